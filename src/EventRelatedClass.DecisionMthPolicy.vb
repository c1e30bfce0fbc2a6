' Runs a two-pass policy-meeting dialogue in which the regime whose turn it is spends Influence
' Points on one MTH instance, identified by the INSTANCE1ID key. On the first pass it reads which
' POLICY_* flag was chosen and echoes the flags, step, instance id and story id back as hidden
' fields. It then draws a prompt, a slider, an INFLUENCE button and a Cancel button. On the second
' pass it reads the same fields, subtracts the slider amount, applies a randomised change to one
' relation, support, expansionist or piracy value in the string lists, logs the result and shows
' it by vidcom. Both the cancel path and the result path remove the pending story row and reset
' the policyMeeting value to 0.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' storyId matches column 11 of the SE_Present row that is removed when the meeting ends, and
    ''' it is echoed as the STORYID hidden field so the second pass receives it again.
    ''' </summary>
    Public Sub ExecHardcodedDecision_MTH_Policy(ByVal storyId As Integer)

        ' Library name used for most list lookups below; the other lookups name SE_Present,
        ' SE_Navy or SE_Trade directly.
        Dim docID As String = "SE_Data"
        Dim i As Integer
        Dim relation_change As Integer


        Dim successChance As Integer
        Dim successRoll As Integer

        Dim arrid As Integer

        '----------------------------------------------------

        Dim IOID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)


        Dim regimeID As Integer
        ' The acting regime is the one whose turn it is, so every read and write keyed by regimeID
        ' concerns the current player.
        regimeID = game.Data.RegimeObj(game.Data.Turn).id
        Dim arrRegimes As Integer
        ' Handle to the regime list, read later for the player's "credits" value.
        arrRegimes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 210, 0, 0))


        '----------------------------------------------------

        Dim arrDocs As Integer
        Dim arrDocIcons As Integer
        Dim arrDocAuthors As Integer

        Dim arrCritters As Integer


        arrDocIcons = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 191, 0, 0))
        arrDocAuthors = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 196, 0, 0))
        arrDocs = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 204, 0, 0))

        arrDocIcons = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 191, 0, 0))
        arrDocAuthors = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 196, 0, 0))

        arrCritters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 123, 0, 0))


        Dim txt As String
        Dim txt2 As String
        Dim txt3 As String


        Dim arrInfluence As Integer
        Dim col_influence As Integer

        Dim regime_id_mth As Integer
        Dim speaker_elder_name As String

        Dim shp_id As Integer
        Dim pres_name As String

        Dim col_patronage As Integer
        Dim col_elder As Integer
        Dim col_pres As Integer
        Dim col_pres_name As Integer
        Dim col_present As Integer
        Dim col_influencesecondary As Integer
        Dim col_regime_regime As Integer
        Dim col_regime_info As Integer
        Dim col_influence_icon As Integer
        Dim col_embassy_regime As Integer
        Dim col_defence_defcon As Integer
        Dim col_present_present As Integer

        Dim arrList148 As Integer
        Dim arrList144 As Integer
        Dim arrList225 As Integer
        Dim arrList363 As Integer
        Dim arrList232 As Integer
        Dim arrList228 As Integer
        Dim arrList169 As Integer
        Dim arrList168 As Integer
        Dim arrList236 As Integer
        Dim arrList237 As Integer
        Dim arrList238 As Integer

        Dim inputSlider As Integer
        Dim inputInfluence As Integer
        Dim inputStep As Integer
        Dim inputSupport As Integer
        Dim inputAgitate As Integer
        Dim inputDiscouragePiracy As Integer
        Dim inputDividends As Integer
        Dim inputExpansion As Integer
        Dim inputBewareRegime As Integer
        Dim inputEncouragePiracy As Integer
        Dim inputBewareMTH As Integer
        Dim inputBefriendMTH As Integer

        Dim speaker_id As Integer

        Dim courtesy As String

        Dim temp_name As String

        Dim inputrelation As Integer
        Dim elder_support As Integer

        Dim dsc As String
        Dim button_blocked As Integer

        Dim reply_speaker_id As Integer

        Dim arrSE_Utility As Integer

        Dim tempregime_id As Integer
        Dim regime_nr As Integer
        Dim found_row As Integer

        Dim policy_regime As Integer

        Dim playerCredits As Integer

        Dim slider_min As Integer
        Dim slider_start As Integer
        Dim slider_max As Integer

        Dim drawx As Integer
        Dim drawy As Integer

        ' Each call resolves a list number within a library to an index into
        ' game.Data.StringListObj, which the GetData and SetData calls below then use.
        arrList148 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 148, 0, 0))
        arrList144 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 144, 0, 0))
        col_pres = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 184, 0, 0))
        col_pres_name = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 188, 0, 0))
        col_present = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        col_influence_icon = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 185, 0, 0))
        col_influencesecondary = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 189, 0, 0))
        col_regime_info = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 186, 0, 0))
        col_present_present = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 190, 0, 0))
        arrList225 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 225, 0, 0))
        arrList363 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 363, 0, 0))
        arrList232 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 232, 0, 0))
        arrList228 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 228, 0, 0))
        arrList169 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 169, 0, 0))
        arrList168 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 168, 0, 0))
        arrList236 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 236, 0, 0))
        arrList237 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 237, 0, 0))
        arrList238 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(docID, 238, 0, 0))
        col_elder = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))
        arrInfluence = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        col_regime_regime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        ' As used below, col_influence holds per-MTH, per-regime values such as influencePoints,
        ' relation, piracy and policyMeeting. col_patronage holds per-MTH values such as leader,
        ' currentElderSupport, newElderSupport and expansionist. col_embassy_regime holds
        ' relations between two MTH instances.
        col_patronage = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        col_embassy_regime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        col_influence = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        col_defence_defcon = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))


        Dim influenceAvailable As Integer

        Dim inputLater As Integer


        '----------------------------------------------------------------------------------
        '----------------------------------------------------------------------------------

        arrid = CInt(Val(CheckUDSKey("INSTANCE1ID", "", 0, 0)))
        ' INSTANCE1ID is sent back as a hidden field further down, so both passes work on the same
        ' MTH row.
        Dim mth_arrid As Integer = arrid
        ' The name sits in column 3 of the row whose column 0 is the instance id; the same lookup
        ' gives the names of other MTH instances in the prompt and result texts.
        Dim mth_name As String = game.Data.StringListObj(col_regime_regime).GetData(0, mth_arrid, 3)

        ' Read on both passes. On the second pass the spend is subtracted from this figure, which
        ' is also what sets the slider maximum on the first pass.
        influenceAvailable = CInt(Val(game.Data.StringListObj(col_influence).GetData3(0, mth_arrid, 1, regimeID, 2, "influencePoints", 3)))


        ' The patronage "leader" entry is a character id, passed on to fetch the elder's name.
        regime_id_mth = CInt(Val(game.Data.StringListObj(col_patronage).GetData2(0, mth_arrid, 1, "leader", 2)))
        speaker_elder_name = Helper_GetCharacterName(regime_id_mth)

        ' Credits only gate the INFLUENCE button; this routine deducts no credits.
        playerCredits = CInt(Val(game.Data.StringListObj(arrRegimes).GetData2(0, regimeID, 1, "credits", 2)))

        ' Event handle attached to the INFLUENCE button further down.
        arrSE_Utility = CheckGetEventByLib("SE_Present", 517, 0, 0)


        'check to see if we are saving for later
        inputLater = CInt(Val(CheckUDSKey("LATERPLEASE", "", 0, 0)))

        ' Each flag counts as chosen only when its value parses above 0. When several are set, the
        ' first one in each ElseIf chain below wins.
        inputSlider = CInt(Val(CheckUDSKey("POLICY_SLIDER", "", 0, 0)))
        inputInfluence = CInt(Val(CheckUDSKey("POLICY_INFLUENCE", "", 0, 0)))
        inputStep = CInt(Val(CheckUDSKey("POLICY_STEP", "", 0, 0)))
        inputSupport = CInt(Val(CheckUDSKey("POLICY_SUPPORT", "", 0, 0)))
        inputAgitate = CInt(Val(CheckUDSKey("POLICY_AGITATE", "", 0, 0)))
        inputDiscouragePiracy = CInt(Val(CheckUDSKey("POLICY_DISCOURAGE_PIRACY", "", 0, 0)))
        inputDividends = CInt(Val(CheckUDSKey("POLICY_DIVIDENDS", "", 0, 0)))
        inputExpansion = CInt(Val(CheckUDSKey("POLICY_EXPANSION", "", 0, 0)))
        inputBewareRegime = CInt(Val(CheckUDSKey("POLICY_BEWARE_REGIME", "", 0, 0)))
        inputEncouragePiracy = CInt(Val(CheckUDSKey("POLICY_ENCOURAGE_PIRACY", "", 0, 0)))
        inputBewareMTH = CInt(Val(CheckUDSKey("POLICY_BEWARE_MTH", "", 0, 0)))
        inputBefriendMTH = CInt(Val(CheckUDSKey("POLICY_BEFRIEND_MTH", "", 0, 0)))

        'Check rest
        For i = 0 To game.Data.StringListObj(col_regime_regime).Length
            ' Column 0 of col_regime_regime holds MTH instance ids. A key such as
            ' POLICY_BEWARE_MTH plus an id means that the id is the target, so the suffix becomes
            ' the flag value.
            tempregime_id = CInt(Val(game.Data.StringListObj(col_regime_regime).Data(i, 0)))

            policy_regime = CInt(Val(CheckUDSKey("POLICY_BEWARE_MTH" & tempregime_id.ToString, "", 0, 0)))
            ' Exit For ends the whole scan at the first suffixed key found, with beware checked
            ' before befriend for the same id.
            If policy_regime > 0 Then
                inputBewareMTH = tempregime_id
                Exit For
            End If

            policy_regime = CInt(Val(CheckUDSKey("POLICY_BEFRIEND_MTH" & tempregime_id.ToString, "", 0, 0)))
            If policy_regime > 0 Then
                inputBefriendMTH = tempregime_id
                Exit For
            End If
        Next

        For i = 0 To game.Data.RegimeCounter
            ' Same scan over the regime table, using regime ids as suffixes for
            ' POLICY_BEWARE_REGIME and POLICY_ENCOURAGE_PIRACY.
            tempregime_id = game.Data.RegimeObj(i).id

            policy_regime = CInt(Val(CheckUDSKey("POLICY_BEWARE_REGIME" & tempregime_id.ToString, "", 0, 0)))
            If policy_regime > 0 Then
                inputBewareRegime = tempregime_id
                Exit For
            End If

            policy_regime = CInt(Val(CheckUDSKey("POLICY_ENCOURAGE_PIRACY" & tempregime_id.ToString, "", 0, 0)))
            If policy_regime > 0 Then
                inputEncouragePiracy = tempregime_id
                Exit For
            End If
        Next

        ' Echoing the resolved flags as hidden fields lets the second pass see the same choice. A
        ' target chosen through a suffixed key comes back as the plain key whose value is the
        ' target id.
        IO_AddHidden("POLICY_SUPPORT", inputSupport)
        IO_AddHidden("POLICY_AGITATE", inputAgitate)
        IO_AddHidden("POLICY_DIVIDENDS", inputDividends)
        IO_AddHidden("POLICY_EXPANSION", inputExpansion)
        IO_AddHidden("POLICY_DISCOURAGE_PIRACY", inputDiscouragePiracy)
        IO_AddHidden("POLICY_ENCOURAGE_PIRACY", inputEncouragePiracy)
        IO_AddHidden("POLICY_BEWARE_MTH", inputBewareMTH)
        IO_AddHidden("POLICY_BEWARE_REGIME", inputBewareRegime)
        IO_AddHidden("POLICY_BEFRIEND_MTH", inputBefriendMTH)

        ' On a first call the step reads below 1 and becomes 1. That value is sent back, so the
        ' call after a button press reads 1, becomes 2 and takes the result branch.
        If inputStep < 1 Then
            inputStep = 1
        Else
            inputStep = inputStep + 1
        End If

        IO_AddHidden("POLICY_STEP", inputStep)

        ' Carrying INSTANCE1ID and STORYID forward keeps the second pass on the same MTH row and
        ' the same pending story row.
        IO_AddHidden("INSTANCE1ID", arrid)
        IO_AddHidden("STORYID", storyId)

        '----------------------------------------------------------------------------------

        'found arr slot id

        shp_id = -1
        i = 1
        ' Reads column 0 of the col_pres row whose column 1 is the slot and whose column 2 is this
        ' regime. Slot 1 is tried first, and slot 32 if that gives no id above 0. The variable i
        ' keeps the slot that is used for the name lookup.
        shp_id = CInt(Val(game.Data.StringListObj(col_pres).GetData2(1, i, 2, regimeID, 0)))
        If shp_id < 1 Then
            i = 32
            shp_id = CInt(Val(game.Data.StringListObj(col_pres).GetData2(1, i, 2, regimeID, 0)))
        End If
        pres_name = game.Data.StringListObj(col_pres_name).GetData(0, i, 1)
        ' The character found with role argument 8 serves as the fallback speaker.
        reply_speaker_id = Helper_GetCharacterId(regimeID, 8, 0, 0, -1)

        ' Speaker tied to shp_id; when none is found the result is -1 and the fallback replaces
        ' it.
        speaker_id = Helper_GetCharacterId(regimeID, 5, shp_id, 0, -1)


        If speaker_id = -1 Then
            speaker_id = reply_speaker_id
        End If

        'END OF CALL_INTRODUCTION CODE
        '******************************************************
        'START OF DECISION CODE


        drawx = 50
        drawy = 50


        txt = "Allright sir!"
        ' txt2 keeps this meeting line unless a policy branch replaces it, and in that case this
        ' line is what gets logged.
        txt2 = "There has been a Policy Meeting between the MTH and shareholder " & game.Data.RegimeObj(game.Data.Turn).Name


        '----------------------------------------------------------------------------------

        If inputLater > 0 Then
            '-------------------------------------------------------
            found_row = game.Data.StringListObj(col_present).FindRow(11, storyId)
            ' Cancel path: removing the story row and zeroing policyMeeting closes the meeting
            ' without spending any influence.
            game.Data.StringListObj(col_present).RemoveRow(found_row)
            game.Data.StringListObj(col_influence).SetData3(0, mth_arrid, 1, regimeID, 2, "policyMeeting", 3, 0, False)


            '-------------------------------------------------------
            txt = "We'll get back to our MTH later, sir! Understood!"

            txt2 = ""

            Helper_PlayWav_Acknowledged(speaker_id, False)

            Helper_Vidcom_Setup(speaker_id, False)
            Helper_Vidcom_Text(txt, False)

            ' Passing Nothing as the button set makes the vidcom show only the spoken text.
            helper_vidcom_buttons(Nothing, False)

            '-------------------------------------------------------
            Exit Sub
            '-------------------------------------------------------
        End If


        ' First pass: builds the prompt and controls only; no game data is changed here.
        If inputStep < 2 Then
            '-------------------------------------------------------
            dsc = ""
            ' Prompt order is Support, Agitate, Dividends, Expansion, Discourage Piracy, Encourage
            ' Piracy, Befriend MTH, Beware MTH, Beware Regime. For the last four, the flag value
            ' is an id used to fetch the target's name.
            If inputSupport > 0 Then
                dsc = "How many Influence Points are we going to spend to support the MTH and improve our relations?"
            ElseIf inputAgitate > 0 Then
                dsc = "How many Influence Points are we going to spend to agitate against current MTH leadership?"
            ElseIf inputDividends > 0 Then
                dsc = "How many Influence Points are we going to spend to push the MTH towards paying more Dividends?"
            ElseIf inputExpansion > 0 Then
                dsc = "How many Influence Points are we going to spend to push the MTH towards building more Ships?"
            ElseIf inputDiscouragePiracy > 0 Then
                dsc = "How many Influence Points are we going to spend to discourage the MTH to sign Piracy Contracts aimed against us?"
            ElseIf inputEncouragePiracy > 0 Then
                temp_name = game.Data.StringListObj(col_regime_regime).GetData(0, inputEncouragePiracy, 3)
                dsc = "How many Influence Points are we going to spend to convince the MTH that it should sign Piracy Contracts against " & temp_name & "?"
            ElseIf inputBefriendMTH > 0 Then
                temp_name = game.Data.StringListObj(col_regime_regime).GetData(0, inputBefriendMTH, 3)
                dsc = "How many Influence Points are we going to spend to convince the MTH that " & temp_name & " is a friend?"
            ElseIf inputBewareMTH > 0 Then
                temp_name = game.Data.StringListObj(col_regime_regime).GetData(0, inputBewareMTH, 3)
                dsc = "How many Influence Points are we going to spend to convince the MTH to beware for MTH " & temp_name & "?"
            ElseIf inputBewareRegime > 0 Then
                ' The Beware Regime flag holds a regime id, so it is converted into an index into
                ' RegimeObj before the name is read.
                regime_nr = game.HandyFunctionsObj.GetRegimeByID(inputBewareRegime)

                dsc = "How many Influence Points are we going to spend to convince the MTH to beware for " & game.Data.RegimeObj(regime_nr).Name & "?"
            End If

            courtesy = "We can spend maximum " & influenceAvailable.ToString & " on this."


            '-------------------------------------------------------

            txt = dsc & " " & Chr(13) & Chr(10) & courtesy

            ' The text block's height is added to drawy so the slider starts below it, with a
            ' further 20-pixel gap.
            drawy = drawy + IO_AddTextAndReturnHeight(txt, drawx, drawy, 800, IO_ColNr.Black, IO_FontNr.Regular)


            drawy = drawy + 20


            '-------------------------------------------------------

            txt = "Influence Points: [[<value>]]"

            ' The range runs from 1 to the available influence, so with 40 available the player
            ' picks 1..40, stored under POLICY_SLIDER for the second pass. With nothing available
            ' the maximum falls below the minimum, and the check below blocks the button.
            slider_min = 1
            slider_start = 1
            slider_max = influenceAvailable
            IO_AddSlider(txt, "POLICY_SLIDER", slider_min, slider_start, slider_max, drawx, drawy, 550, IO_ColNr.Black, IO_FontNr.Regular, 0)


            '-------------------------------------------------------

            dsc = "Click to spend specified Influence Points!"
            button_blocked = 0
            ' The button is greyed out with an explanation only when credits or influence are below
            ' the slider minimum of 1.
            If playerCredits < slider_min Or influenceAvailable < slider_min Then
                button_blocked = 1
                dsc = "You do not have enough Credits or Influence Points to make a bid."
            End If

            ' Pressing INFLUENCE sets POLICY_INFLUENCE, which the second pass requires before
            ' anything is spent.
            IO_AddButton("INFLUENCE", drawx + 600, drawy + 8, 200, "POLICY_INFLUENCE", tempregime_id, button_blocked, dsc, arrSE_Utility, 0)

            ' Moves down for the Cancel button, which sets LATERPLEASE to 1 so the next call takes
            ' the cancel path.
            drawy = drawy + 50


            '-------------------------------------------------------
            IO_AddButton("Cancel", drawx, drawy, 150, "LATERPLEASE", 1, 0, "Click to cancel the Policy Meeting", -1, 0)


            '-------------------------------------------------------

        Else
            '-------------------------------------------------------

            If inputInfluence > 0 Then
                ' Second pass after the INFLUENCE press: the slider amount is spent before the
                ' outcome is rolled, and the remainder is floored at 0. For example, 30 available
                ' with 45 on the slider leaves 0.
                influenceAvailable = influenceAvailable - inputSlider


                If influenceAvailable < 0 Then
                    influenceAvailable = 0
                End If

                game.Data.StringListObj(col_influence).SetData3(0, mth_arrid, 1, regimeID, 2, "influencePoints", 3, influenceAvailable, True)

                If inputSupport > 0 Then
                    inputrelation = CInt(Val(game.Data.StringListObj(col_influence).GetData3(0, mth_arrid, 1, regimeID, 2, "relation", 3)))
                    elder_support = CInt(Val(game.Data.StringListObj(col_patronage).GetData2(0, mth_arrid, 1, "currentElderSupport", 2)))

                    relation_change = inputrelation
                    ' successChance is the smaller of a random draw and the slider amount. If the
                    ' draw is below the slider, a second draw tops it up toward the slider, so
                    ' larger spends tend to give larger effects. For example, slider 50 with a
                    ' draw of 30 and a top-up of 12 gives 42.
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)


                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If


                    ' The gain is 1 plus successChance/10, with CInt rounding halves to even, then
                    ' clamped to -50..50. For example, relation 10 with successChance 42 gives
                    ' 10+1+4 = 15, a change of 5; starting at 48, the clamp gives 50 and a change
                    ' of 2.
                    inputrelation = inputrelation + 1
                    inputrelation = inputrelation + CInt(successChance / 10)
                    inputrelation = Math.Min(50, Math.Max(-50, inputrelation))
                    relation_change = Math.Abs(inputrelation - relation_change)

                    ' The relation gain is passed to Helper_RollDice with 3, and the roll is added
                    ' to currentElderSupport for both the message and the write-back.
                    successRoll = Helper_RollDice(relation_change, 3)

                    elder_support = elder_support + successRoll


                    txt2 = game.Data.RegimeObj(game.Data.Turn).Name & " relation with MTH was improved with +" & relation_change.ToString & " points. Support for current leadership went up with +" & successRoll.ToString & " to " & elder_support.ToString & "."

                    game.Data.StringListObj(col_influence).SetData3(0, mth_arrid, 1, regimeID, 2, "relation", 3, inputrelation, True)
                    game.Data.StringListObj(col_patronage).SetData2(0, mth_arrid, 1, "currentElderSupport", 2, elder_support, True)


                ElseIf inputAgitate > 0 Then
                    ' Agitate lowers this regime's relation with the MTH and raises
                    ' newElderSupport instead of currentElderSupport.
                    inputrelation = CInt(Val(game.Data.StringListObj(col_influence).GetData3(0, mth_arrid, 1, regimeID, 2, "relation", 3)))
                    elder_support = CInt(Val(game.Data.StringListObj(col_patronage).GetData2(0, mth_arrid, 1, "newElderSupport", 2)))

                    relation_change = inputrelation
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)


                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If


                    inputrelation = inputrelation - 1
                    ' The penalty is 1 plus successChance/20, half the Support rate. For example,
                    ' relation 10 with successChance 42 gives 10-1-2 = 7, a change of 3; the
                    ' change is then rolled with 6 and added to newElderSupport.
                    inputrelation = inputrelation - CInt(successChance / 20)
                    inputrelation = Math.Min(50, Math.Max(-50, inputrelation))
                    relation_change = Math.Abs(inputrelation - relation_change)

                    successRoll = Helper_RollDice(relation_change, 6)

                    elder_support = elder_support + successRoll


                    txt2 = game.Data.RegimeObj(game.Data.Turn).Name & " relation with MTH degraded with " & relation_change.ToString & " points. Support for new leadership went up with +" & successRoll.ToString & " to " & elder_support.ToString & "."

                    game.Data.StringListObj(col_influence).SetData3(0, mth_arrid, 1, regimeID, 2, "relation", 3, inputrelation, True)
                    game.Data.StringListObj(col_patronage).SetData2(0, mth_arrid, 1, "newElderSupport", 2, elder_support, True)


                ElseIf inputDividends > 0 Then
                    ' Dividends and Expansion both move the single expansionist value: downward
                    ' here, upward in the Expansion branch.
                    inputrelation = CInt(Val(game.Data.StringListObj(col_patronage).GetData2(0, mth_arrid, 1, "expansionist", 2)))
                    relation_change = inputrelation
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)


                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If

                    inputrelation = inputrelation + 1
                    ' For example, expansionist 10 with successChance 30 gives 10+1-3 = 8,
                    ' reported as a reduction of 2.
                    inputrelation = inputrelation - CInt(successChance / 10)
                    inputrelation = Math.Min(50, Math.Max(-50, inputrelation))
                    relation_change = Math.Abs(inputrelation - relation_change)

                    txt2 = "MTH Expansionist tendency was reduced with " & relation_change.ToString & " points."

                    game.Data.StringListObj(col_patronage).SetData2(0, mth_arrid, 1, "expansionist", 2, inputrelation, True)


                ElseIf inputDiscouragePiracy > 0 Then
                    ' Discourage Piracy lowers the piracy value stored for this regime, clamped to
                    ' -100..100 instead of -50..50. For example, piracy 0 with successChance 42
                    ' gives 0-1-4 = -5, a change of 5.
                    inputrelation = CInt(Val(game.Data.StringListObj(col_influence).GetData3(0, mth_arrid, 1, regimeID, 2, "piracy", 3)))

                    relation_change = inputrelation
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)

                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If

                    inputrelation = inputrelation - 1
                    inputrelation = inputrelation - CInt(successChance / 10)
                    inputrelation = Math.Min(100, Math.Max(-100, inputrelation))
                    relation_change = Math.Abs(inputrelation - relation_change)
                    successRoll = Helper_RollDice(relation_change, 3)

                    elder_support = elder_support + successRoll

                    txt2 = "Piracy Attitude against " & game.Data.RegimeObj(game.Data.Turn).Name & " changed with -" & relation_change.ToString & " points. "

                    game.Data.StringListObj(col_influence).SetData3(0, mth_arrid, 1, regimeID, 2, "piracy", 3, inputrelation, True)


                ElseIf inputExpansion > 0 Then
                    ' Mirror of Dividends: expansionist 10 with successChance 30 gives 10+1+3 =
                    ' 14, reported as +4.
                    inputrelation = CInt(Val(game.Data.StringListObj(col_patronage).GetData2(0, mth_arrid, 1, "expansionist", 2)))
                    relation_change = inputrelation
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)


                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If

                    inputrelation = inputrelation + 1
                    inputrelation = inputrelation + CInt(successChance / 10)
                    inputrelation = Math.Min(50, Math.Max(-50, inputrelation))
                    relation_change = Math.Abs(inputrelation - relation_change)


                    txt2 = "MTH Expansionist tendency was increased with +" & relation_change.ToString & " points."

                    game.Data.StringListObj(col_patronage).SetData2(0, mth_arrid, 1, "expansionist", 2, inputrelation, True)


                ElseIf inputBefriendMTH > 0 Then
                    ' col_embassy_regime is keyed by this MTH and the other MTH id. From this
                    ' branch on, relation_change is a signed difference rather than an absolute
                    ' value.
                    inputrelation = CInt(Val(game.Data.StringListObj(col_embassy_regime).GetData3(0, mth_arrid, 1, inputBefriendMTH, 2, "relation", 3)))

                    relation_change = inputrelation
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)

                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If

                    inputrelation = inputrelation + 1
                    inputrelation = inputrelation + CInt(successChance / 10)
                    inputrelation = Math.Min(50, Math.Max(-50, inputrelation))
                    relation_change = inputrelation - relation_change

                    temp_name = game.Data.StringListObj(col_regime_regime).GetData(0, inputBefriendMTH, 3)

                    txt2 = "Our MTH's relation with the MTH " & temp_name & " was increased with +" & relation_change.ToString & " points."

                    'Both ways
                    game.Data.StringListObj(col_embassy_regime).SetData3(0, mth_arrid, 1, inputBefriendMTH, 2, "relation", 3, inputrelation, True)
                    ' The same new value is written under the reverse key pair, so both MTH
                    ' instances hold the same relation.
                    game.Data.StringListObj(col_embassy_regime).SetData3(0, inputBefriendMTH, 1, mth_arrid, 2, "relation", 3, inputrelation, True)


                ElseIf inputBewareMTH > 0 Then
                    inputrelation = CInt(Val(game.Data.StringListObj(col_embassy_regime).GetData3(0, mth_arrid, 1, inputBewareMTH, 2, "relation", 3)))

                    relation_change = inputrelation
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)

                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If


                    inputrelation = inputrelation - 1
                    ' Beware MTH re-draws successChance between half and double its value before
                    ' using it. For example, 40 becomes a value from 20 to about 80, which cuts 1
                    ' plus 2 to 8 points.
                    successChance = RandyNumber.Next(CInt(successChance / 2), (successChance * 2))


                    inputrelation = inputrelation - CInt(successChance / 10)
                    inputrelation = Math.Min(50, Math.Max(-50, inputrelation))
                    ' Because the difference is signed, the message shows a negative figure, such
                    ' as "decreased with -6 points".
                    relation_change = inputrelation - relation_change

                    temp_name = game.Data.StringListObj(col_regime_regime).GetData(0, inputBewareMTH, 3)

                    txt2 = "Our MTH's relation with the MTH " & temp_name & " was decreased with " & relation_change.ToString & " points."

                    'Both ways
                    game.Data.StringListObj(col_embassy_regime).SetData3(0, mth_arrid, 1, inputBewareMTH, 2, "relation", 3, inputrelation, True)
                    game.Data.StringListObj(col_embassy_regime).SetData3(0, inputBewareMTH, 1, mth_arrid, 2, "relation", 3, inputrelation, True)

                ElseIf inputBewareRegime > 0 Then
                    ' Beware Regime lowers the MTH's relation entry keyed by the target regime id,
                    ' not by the acting regime; the name comes from RegimeObj through
                    ' GetRegimeByID.
                    inputrelation = CInt(Val(game.Data.StringListObj(col_influence).GetData3(0, mth_arrid, 1, inputBewareRegime, 2, "relation", 3)))

                    relation_change = inputrelation
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)

                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If

                    inputrelation = inputrelation - 1
                    inputrelation = inputrelation - CInt(successChance / 10)
                    inputrelation = Math.Min(50, Math.Max(-50, inputrelation))
                    relation_change = inputrelation - relation_change

                    temp_name = game.Data.RegimeObj(game.HandyFunctionsObj.GetRegimeByID(inputBewareRegime)).Name

                    txt2 = "The MTH relation with " & temp_name & " was decreased with " & relation_change.ToString & " points."

                    game.Data.StringListObj(col_influence).SetData3(0, mth_arrid, 1, inputBewareRegime, 2, "relation", 3, inputrelation, True)
                ElseIf inputEncouragePiracy > 0 Then

                    ' Encourage Piracy raises the piracy value keyed by the target regime, clamped
                    ' to -100..100. For example, 20 with successChance 42 gives 25, reported as
                    ' +5.
                    inputrelation = CInt(Val(game.Data.StringListObj(col_influence).GetData3(0, mth_arrid, 1, inputEncouragePiracy, 2, "piracy", 3)))
                    relation_change = inputrelation
                    successChance = Math.Min(RandyNumber.Next(10, 200), inputSlider)

                    If successChance < inputSlider Then
                        successChance = successChance + RandyNumber.Next(0, (inputSlider - successChance))
                    End If

                    inputrelation = inputrelation + 1
                    inputrelation = inputrelation + CInt(successChance / 10)
                    inputrelation = Math.Min(100, Math.Max(-100, inputrelation))
                    relation_change = inputrelation - relation_change

                    temp_name = game.Data.RegimeObj(game.HandyFunctionsObj.GetRegimeByID(inputEncouragePiracy)).Name

                    txt2 = "Piracy attitude against " & temp_name & " has gone up with +" & relation_change.ToString & " points."

                    game.Data.StringListObj(col_influence).SetData3(0, mth_arrid, 1, inputEncouragePiracy, 2, "piracy", 3, inputrelation, True)
                End If

                '-----------------------------------
                txt = inputSlider.ToString & " Influence Points were spent." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Result: " & txt2 & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Mission accomplished, sir!"


                ' Two rows go to the SE_Navy history list, keyed by the MTH id and the current
                ' round, with type "6": first the spend summary, then the result text.
                If inputLater < 1 And txt2.Length > 1 Then
                    txt3 = game.Data.RegimeObj(game.Data.Turn).Name & " spent " & inputSlider.ToString & " Influence Points."
                    game.Data.StringListObj(col_elder).AddRowWithData(mth_arrid.ToString, game.Data.Round.ToString, "6", txt3, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    game.Data.StringListObj(col_elder).AddRowWithData(mth_arrid.ToString, game.Data.Round.ToString, "6", txt2, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                End If
            Else
                ' Reached when the second pass runs without POLICY_INFLUENCE set by the button; no
                ' influence is spent and no values change.
                txt = "Communications did not succeed. Sorry, sir!"
            End If

            '-------------------------------------------------------

            found_row = game.Data.StringListObj(col_present).FindRow(11, storyId)
            ' Whether or not influence was spent, the pending story row is removed and
            ' policyMeeting is reset, so the meeting ends after this pass.
            game.Data.StringListObj(col_present).RemoveRow(found_row)
            game.Data.StringListObj(col_influence).SetData3(0, mth_arrid, 1, regimeID, 2, "policyMeeting", 3, 0, False)


            Helper_PlayWav_Acknowledged(speaker_id, False)

            Helper_Vidcom_Setup(speaker_id, False)
            Helper_Vidcom_Text(txt, False)

            helper_vidcom_buttons(Nothing, False)

            '-------------------------------------------------------
            Exit Sub
        End If

        '------------------------------------------------------------------------------

    End Sub

End Class
