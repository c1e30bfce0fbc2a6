' Applies the confirmed choices of two popups against the current regime's stored data, then
' reports the result through a video-comm message. The colonist handler either disbands recruits
' into a zone's population or sends colonists from an HQ unit into the zone. The trade handler
' buys or sells items between the regime's purse and a zone market. Both handlers read the popup
' inputs through CheckUDSKey and the presentation list, update unit or location inventories and
' the string lists, and finish by resetting game.EditObj.UDSinputCounter to -1. The recruit branch
' is tested before the colonist branch, so at most one of them runs per call.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Handles the colonist popup; the feedback argument is not read in the body. The item
    ''' removals, population changes and distance cost all use desthq_id, the HQ found at the zone's
    ''' target location, and targetlocidx stays -1 when that location is not found.
    ''' </summary>
    Public Sub Hardcoded_Gui_Colonist_Commence(ByVal feedback As Integer)
        Dim ui_choice As Integer
        Dim ui_slider As Integer
        Dim ui_choice2 As Integer
        Dim ui_slider2 As Integer
        Dim ui_curtab As Integer

        Dim targethexid As Integer
        Dim targetlocidx As Integer
        Dim e As String = "SE_Data"
        ' Each list index below is resolved in two steps: CheckStringlistID returns an ID and
        ' GetStringListByID turns it into a position in game.Data.StringListObj.
        Dim maxproduction_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 143, 0, 0))
        Dim tpe As String = "SE_Trade"


        Dim xe As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim xf As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim xj As Integer = game.HandyFunctionsObj.GetStringListByID(xf)

        Dim zones_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 123, 0, 0))
        Dim zonepop_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 160, 0, 0))
        Dim characterlist_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 148, 0, 0))
        Dim character_effectslist_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 144, 0, 0))
        Dim generals_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 149, 0, 0))
        Dim temprelations_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 166, 0, 0))
        Dim regime_id As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim characters_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 196, 0, 0))
        Dim vidcomtext_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 204, 0, 0))
        Dim speechtext_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 210, 0, 0))

        Dim adverbs_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tpe, 251, 0, 0))
        Dim adjectives_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tpe, 252, 0, 0))
        Dim names_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tpe, 253, 0, 0))
        Dim verbs_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tpe, 254, 0, 0))

        ' Each value is parsed with Val, so a missing or non-numeric key gives 0. A 0 in a choice
        ' or slider value makes its branch below fail its test.
        ui_choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        ui_slider = Val(CheckUDSKey("SLIDER", "", 0, 0))
        ui_choice2 = Val(CheckUDSKey("CHOICE2", "", 0, 0))
        ui_slider2 = Val(CheckUDSKey("SLIDER2", "", 0, 0))
        Dim ui_jointype As Integer = Val(CheckUDSKey("JOINTYPE", "", 0, 0))

        ' The current tab and the source zone ID are read from row 0 of the presentation list,
        ' keyed by name in column 0 with the value in column 1.
        ui_curtab = Val(game.Data.StringListObj(xj).GetData(0, "CURTAB", 1))
        Dim sourcehex_id As Integer = Val(game.Data.StringListObj(xj).GetData(0, "ZONE", 1))

        Dim hex_id As Integer = sourcehex_id
        ' Column 7 of the zone row is the zone's display text, and column 6 holds the ID of its
        ' target location.
        Dim plyr_text As String = game.Data.StringListObj(zones_idx).GetData(0, hex_id, 7)

        targethexid = Val(game.Data.StringListObj(zones_idx).GetData(0, hex_id, 6))
        targetlocidx = game.HandyFunctionsObj.GetLocationByID(targethexid)

        Dim desthq_id As Integer = -1
        Dim targethexidx As Integer = -1
        Dim targethexidy As Integer = -1
        ' The HQ ID and the map coordinates come from the target location. If no location matches,
        ' desthq_id stays -1 and the coordinates stay -1.
        If targetlocidx > -1 Then
            desthq_id = game.Data.LocObj(targetlocidx).HQ
            targethexidx = game.Data.LocObj(targetlocidx).X
            targethexidy = game.Data.LocObj(targetlocidx).Y
        End If

        ' The character who speaks is looked up with selector 10 and the source zone as argument.
        ' If that returns -1, selector 8 is used instead.
        Dim sourcechar_id As Integer = Helper_GetCharacterId(regime_id, 10, sourcehex_id, 0, -1)
        Dim i As Integer = sourcechar_id

        If i = -1 Then i = Helper_GetCharacterId(regime_id, 8, 0, -1, -1)

        'GET CHARACTER INFO
        Dim i_title As String = game.Data.StringListObj(characters_idx).GetData(0, i, 2)
        Dim i_firstname As String = game.Data.StringListObj(characters_idx).GetData(0, i, 3)
        Dim i_surname As String = game.Data.StringListObj(characters_idx).GetData(0, i, 4)
        Dim i_job As String = Helper_GetCharacterJobTitle(i, False, False)

        'GET DEMO NAME
        Dim demo_name As String = i_firstname & " " & i_surname

        ' IO_AddClear runs before the hidden CLOSEPOPUP value is added, so that value is not
        ' cleared.
        IO_AddClear()
        Dim background_x As Integer = 50
        Dim background_y As Integer = 50
        Dim background_buffer As Integer = 1000

        SetUDSKey("BACKUPSKIP", 1)
        IO_AddHidden("CLOSEPOPUP", 1)

        'MAIN MODULE
        If ui_choice2 > 0 And ui_slider2 > 0 Then
            'Update cost
            game.Data.UnitObj(desthq_id).items.list.RemoveWeight(9, ui_slider2, 0, 0, 0, 0, 0, True, False, True)
            ' Column 2 of the regime's row in the production list is compared below with column 9
            ' of the zone. The cultural score only moves when the two differ.
            Dim r_desthqcredits_idx As Integer = Val(game.Data.StringListObj(maxproduction_idx).GetData(0, regime_id, 2))

            Dim production_idx As Integer = Val(game.Data.StringListObj(zones_idx).GetData(0, sourcehex_id, 9))

            Dim old_pop As Integer
            Dim new_pop As Integer
            Dim oldcas As Integer

            old_pop = Val(game.Data.StringListObj(zonepop_idx).GetData2(0, sourcehex_id, 1, "pop", 2))
            new_pop = old_pop

            ' The slider counts hundreds, as the message shows by appending "00". A slider of 3
            ' adds 3 to the stored pop and reports 300 Recruits.
            new_pop = new_pop + ui_slider2
            game.Data.StringListObj(zonepop_idx).SetData2(0, sourcehex_id, 1, "pop", 2, new_pop, False)

            Dim cl_explanation As String = "You disbanded " & ui_slider2.ToString & "00 Recruits. They have been integrated in the population of " & plyr_text & "."

            ' If the population ends below 1, the zone's production column is set to the regime's
            ' value. That makes the test below false, so the division by new_pop is skipped when
            ' the population is zero or negative.
            If new_pop < 1 Then
                production_idx = r_desthqcredits_idx
                game.Data.StringListObj(zones_idx).SetData(0, sourcehex_id, 9, production_idx, False)
            End If

            If r_desthqcredits_idx <> production_idx Then

                oldcas = Val(game.Data.StringListObj(zonepop_idx).GetData2(0, sourcehex_id, 1, "cas", 2))
                Dim oldcas0 As Integer = oldcas

                Dim maxpercent As Integer = 100 - oldcas
                ' The score rises by the free share times the fraction of the population that is
                ' new. Example: oldcas 40, old_pop 10, slider 5 gives new_pop 15. Then maxpercent
                ' is 60, 60 × 5/15 = 20, and oldcas becomes 60. The Double product is rounded on
                ' assignment to Integer.
                Dim addpercentage As Integer = maxpercent * ((new_pop - old_pop) / new_pop)
                oldcas = oldcas + addpercentage
                ' The cap keeps the score at or below 100. The reported difference is taken after
                ' capping, so it reflects the value actually stored.
                If oldcas >= 100 Then oldcas = 100

                game.Data.StringListObj(zonepop_idx).SetData2(0, sourcehex_id, 1, "cas", 2, oldcas, True)

                Dim difference As Integer = oldcas - oldcas0

                If difference > 0 Then cl_explanation = cl_explanation & vbCrLf & "Cultural Adjustment Score +" & difference.ToString & "."


            End If


            ' Acknowledgement sound, vidcom frame, text and buttons are sent for character i in
            ' this order. The colonist branch repeats the same sequence.
            Helper_PlayWav_Acknowledged(i, False)
            Helper_Vidcom_Setup(i, False)
            Helper_Vidcom_Text(cl_explanation, False)


            helper_vidcom_buttons(Nothing, False)


        ElseIf ui_choice > 0 And ui_slider > 0 Then

            'Update cost
            game.Data.UnitObj(desthq_id).items.list.RemoveWeight(12, ui_slider, 0, 0, 0, 0, 0, True, False, True)
            ' Colonist branch: the HQ pays slider units of item 12. The same zone and regime
            ' production columns as in the recruit branch decide whether the cultural score
            ' changes.
            Dim r_desthqgovcredits_idx As Integer = Val(game.Data.StringListObj(maxproduction_idx).GetData(0, regime_id, 2))
            Dim production_idx As Integer = Val(game.Data.StringListObj(zones_idx).GetData(0, sourcehex_id, 9))
            Dim old_pop As Integer
            Dim new_pop As Integer
            Dim oldcas As Integer
            Dim cl_explanation As String

            ' commencelong is set only when the target location does not stand on the HQ's own
            ' hex. Only then is a distance cost charged along the path.
            Dim sourceloc_idx As Integer = 0
            Dim commencelong As Boolean = False
            If targetlocidx > -1 Then
                If targethexidx <> game.Data.UnitObj(desthq_id).x Or targethexidy <> game.Data.UnitObj(desthq_id).y Then
                    commencelong = True
                    Dim temp1 As MapMatrix2
                    ' TempValue(0) is copied aside before the move prediction and written back
                    ' after the trajectory lookup. Whatever it held before this call therefore
                    ' survives the path search. Both loops run from 0 to the width and height
                    ' inclusive.
                    temp1 = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                    For i_temp1 = 0 To game.Data.MapObj(0).MapWidth
                        For i_temp2 = 0 To game.Data.MapObj(0).MapHeight
                            temp1.Value(i_temp1, i_temp2) = game.EditObj.TempValue(0).Value(i_temp1, i_temp2)
                        Next
                    Next

                    'FINDS MOVEMENT COSTS WHERE CROSSING UNKNOWN TILES COST 1 MOVE
                    game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(desthq_id).x, game.Data.UnitObj(desthq_id).y, game.Data.UnitObj(desthq_id).map, -1, False, False, False, 0, 999, False, False, False, -1)

                    sourceloc_idx = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(targethexidx, targethexidy, game.Data.UnitObj(desthq_id).x, game.Data.UnitObj(desthq_id).y, True, 0, 1)
                    ' Any trajectory result below 1 is clamped to 0.
                    If sourceloc_idx < 1 Then sourceloc_idx = 0
                    For i_temp1 = 0 To game.Data.MapObj(0).MapWidth
                        For i_temp2 = 0 To game.Data.MapObj(0).MapHeight
                            game.EditObj.TempValue(0).Value(i_temp1, i_temp2) = temp1.Value(i_temp1, i_temp2)
                        Next
                    Next

                End If
            End If
            If commencelong = True And targetlocidx > -1 Then
                ' The distance cost is five points per slider unit. A slider of 4 removes 20
                ' points along the trajectory ending at the target hex.
                Dim movcost As Integer = ui_slider * 5
                game.ProcessingObj.LIS_RemovePointsFromTrajectory(targethexidx, targethexidy, movcost, -1, 1, 1)
            End If

            ' A join type of 2 adds the colonists to the zone's pop entry and may raise the
            ' cultural score. Any other join type adds them to the worker entry with no score
            ' change.
            If ui_jointype = 2 Then
                old_pop = Val(game.Data.StringListObj(zonepop_idx).GetData2(0, sourcehex_id, 1, "pop", 2))
                new_pop = old_pop
                new_pop = new_pop + ui_slider
                game.Data.StringListObj(zonepop_idx).SetData2(0, sourcehex_id, 1, "pop", 2, new_pop, True)
                cl_explanation = "You sent " & ui_slider.ToString & "00 colonists. They have been integrated in the population."

                If new_pop < 1 Then
                    production_idx = r_desthqgovcredits_idx
                    game.Data.StringListObj(zones_idx).SetData(0, sourcehex_id, 9, production_idx, False)
                End If
                If r_desthqgovcredits_idx <> production_idx Then

                    oldcas = Val(game.Data.StringListObj(zonepop_idx).GetData2(0, sourcehex_id, 1, "cas", 2))
                    Dim oldcas0 As Integer = oldcas

                    Dim maxpercent As Integer = 100 - oldcas
                    ' Same calculation as in the recruit branch. Example: oldcas 0, old_pop 20,
                    ' slider 20 gives 100 × 20/40 = 50, so the score goes from 0 to 50.
                    Dim addpercentage As Integer = maxpercent * ((new_pop - old_pop) / new_pop)
                    oldcas = oldcas + addpercentage
                    If oldcas >= 100 Then oldcas = 100

                    game.Data.StringListObj(zonepop_idx).SetData2(0, sourcehex_id, 1, "cas", 2, oldcas, True)

                    Dim difference As Integer = oldcas - oldcas0

                    If difference > 0 Then cl_explanation = cl_explanation & vbCrLf & "Cultural Adjustment Score +" & difference.ToString & "."

                End If


            Else
                ' The worker count is increased directly. This path has no population guard and
                ' leaves the cultural score unchanged.
                old_pop = Val(game.Data.StringListObj(zonepop_idx).GetData2(0, sourcehex_id, 1, "worker", 2))
                new_pop = old_pop
                new_pop = new_pop + ui_slider
                game.Data.StringListObj(zonepop_idx).SetData2(0, sourcehex_id, 1, "worker", 2, new_pop, True)

                cl_explanation = "You sent " & ui_slider.ToString & "00 colonists. They have joined the workforce."

            End If


            Helper_PlayWav_Acknowledged(i, False)
            Helper_Vidcom_Setup(i, False)
            Helper_Vidcom_Text(cl_explanation, False)


            helper_vidcom_buttons(Nothing, False)
        End If

        ' The input counter is reset to -1 on every path, including when neither branch ran
        ' because a choice or slider was 0.
        game.EditObj.UDSinputCounter = -1
    End Sub


    ''' <summary>
    ''' Handles the trade popup, where tab 1 buys and tab 2 sells. The stock, price, record and
    ''' credit data sit in the list rows selected by i_list, and the regime's credits and commerce
    ''' value sit in the speechtext_idx list. The feedback argument is not read.
    ''' </summary>
    Public Sub Hardcoded_Gui_Trade_Commence(ByVal feedback As Integer)
        '*"Commerce" in this sense includes not only trade in real goods, but any kind of transaction between entities such as exchanges of inventory, authorities and credits.

        Dim ui_choice As Integer
        Dim ui_slider As Integer
        Dim ui_tradetype As Integer
        Dim ui_curtab As Integer

        Dim targethexid As Integer
        Dim targetlocidx As Integer
        Dim e As String = "SE_Data"
        Dim tpe As String = "SE_Trade"


        Dim xe As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim xf As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim xj As Integer = game.HandyFunctionsObj.GetStringListByID(xf)

        Dim zones_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 123, 0, 0))
        Dim zonepop_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 160, 0, 0))
        Dim characterlist_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 148, 0, 0))
        Dim character_effectslist_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 144, 0, 0))
        Dim generals_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 149, 0, 0))
        Dim temprelations_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 166, 0, 0))
        Dim regime_id As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim characters_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 196, 0, 0))
        Dim vidcomtext_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 204, 0, 0))
        Dim speechtext_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 210, 0, 0))

        Dim adverbs_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tpe, 251, 0, 0))
        Dim adjectives_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tpe, 252, 0, 0))
        Dim names_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tpe, 253, 0, 0))
        Dim verbs_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tpe, 254, 0, 0))

        Dim questionsandanswers_idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 400, 0, 0))


        ui_choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        ' The slider key carries the choice number as a suffix. Choice 7 reads SLIDER7, so each
        ' item has its own slider value.
        ui_slider = Val(CheckUDSKey("SLIDER" & ui_choice.ToString, "", 0, 0))

        ui_curtab = Val(game.Data.StringListObj(xj).GetData(0, "CURTAB", 1))
        Dim sourcehex_id As Integer = Val(game.Data.StringListObj(xj).GetData(0, "ZONE", 1))
        Dim desthq_id As Integer = Val(CheckUDSKey("SHQ", "", 0, 0))
        Dim hex_id As Integer = sourcehex_id
        Dim plyr_text As String = game.Data.StringListObj(zones_idx).GetData(0, hex_id, 7)
        Dim demo_rel As Integer = -1
        ' A trade mode below 1 becomes 1, and an AI regime is always forced to mode 1. Mode 1
        ' trades through the HQ unit and the source zone's market. Mode 2 trades through the
        ' selected zone's location inventory and that zone's market.
        ui_tradetype = Val(game.Data.StringListObj(xj).GetData(0, "CURTRADEMODE", 1))
        If ui_tradetype < 1 Then ui_tradetype = 1
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then ui_tradetype = 1


        ' The destination zone is the zone under the selected map hex. If it is 0 or less, the
        ' mode falls back to 1 and plyr_name stays "None".
        Dim desthex_id As Integer = CheckLibVarHex(game.SelectX, game.SelectY, "SE_Data", "Zones")
        targethexid = Val(game.Data.StringListObj(zones_idx).GetData(0, desthex_id, 6))
        targetlocidx = game.HandyFunctionsObj.GetLocationByID(targethexid)
        Dim plyr_name As String = "None"
        If desthex_id > 0 Then
            plyr_name = game.Data.StringListObj(zones_idx).GetData(0, desthex_id, 7)
        Else
            ui_tradetype = 1
        End If

        ' demo_rel takes the HQ ID from the SHQ key only when it is positive. It is then used to
        ' index UnitObj for both the historical ID and the inventory changes.
        If desthq_id > 0 Then demo_rel = desthq_id
        Dim sourcechar_id As Integer = game.Data.HistoricalUnitObj(game.Data.UnitObj(demo_rel).Historical).ID
        Dim sourcechar_pcr As Integer
        ' Mode 1 looks for the speaker with selector 4 and the HQ's historical unit ID. Mode 2
        ' uses selector 10 and the destination zone. Any result below 1 falls back to the selector
        ' 8 character.
        If ui_tradetype = 1 Then

            sourcechar_pcr = Helper_GetCharacterId(regime_id, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(demo_rel).Historical).ID, 0, -1)
        ElseIf ui_tradetype = 2 Then
            sourcechar_pcr = Helper_GetCharacterId(regime_id, 10, desthex_id, 0, -1)
        End If


        Dim demo_cap As Integer = Helper_GetCharacterId(regime_id, 8, 0, 0, -1)
        If sourcechar_pcr < 1 Then sourcechar_pcr = demo_cap


        Dim i As Integer = sourcechar_pcr

        Dim i_title As String = game.Data.StringListObj(characters_idx).GetData(0, i, 2)
        Dim i_firstname As String = game.Data.StringListObj(characters_idx).GetData(0, i, 3)
        Dim i_surname As String = game.Data.StringListObj(characters_idx).GetData(0, i, 4)
        Dim i_job As String = Helper_GetCharacterJobTitle(i, False, False)

        Dim demo_name As String = i_firstname & " " & i_surname

        ' demo_rel is written back as the hidden SHQ value, and this happens before the output is
        ' cleared.
        IO_AddHidden("SHQ", demo_rel)

        ' The regime's spendable credits are the "credits" entry, in column 2, of the regime's row
        ' in this list. Buying lowers that value and selling raises it.
        Dim desthq_credits As Integer = Val(game.Data.StringListObj(speechtext_idx).GetData2(0, regime_id, 1, "credits", 2))

        IO_AddClear()

        Dim background_x As Integer = 50
        Dim background_y As Integer = 50
        Dim background_buffer As Integer = 1000


        'MAIN MODULE

        If ui_choice > 0 And ui_slider > 0 Then

            Dim sourcecmdr_idx As Integer
            Dim itemprice As Integer

            sourcecmdr_idx = ui_choice

            ' The roll uses skill 20. Only the part above 100 counts: a quarter of the excess,
            ' capped at 50. Example: a roll of 160 gives 60/4 = 15. A roll of 320 gives 55, which
            ' is capped to 50.
            Dim skill As Integer = CheckHardcoded_SkillRoll(sourcechar_pcr, 20, False, 0, False, False, False, False, False, False)

            'STEP 1: save result in character sheet

            Dim original_roll As Integer = skill
            Dim modifier As Integer = 0
            If skill > 100 Then
                skill = skill - 100
                modifier = skill / 4
                If modifier > 50 Then modifier = 50
            End If

            ' The log records the raw roll, not the reduced value, together with the computed
            ' modifier.
            SkillLog(sourcechar_pcr, 20, original_roll, "Trade Negotiation", modifier, 1, sourcechar_id, 0, "%")

            Helper_PlayWav_Acknowledged(sourcechar_pcr, False)
            Helper_Vidcom_Setup(sourcechar_pcr, False)

            If ui_curtab = 1 Then
                Dim i_list As Integer
                ' The names list maps a zone ID to the row index i_list used in the verbs and
                ' adjectives lists. Mode 1 uses the source zone and mode 2 the destination zone.
                If ui_tradetype = 1 Then
                    i_list = Val(game.Data.StringListObj(names_idx).GetData(0, hex_id, 1))
                ElseIf ui_tradetype = 2 Then
                    i_list = Val(game.Data.StringListObj(names_idx).GetData(0, desthex_id, 1))
                End If
                'SHQ HAS THE MONEY


                Dim old_zonehqcredits As Integer
                ' In the verbs list, the row for i_list has one entry per item keyed by the choice
                ' number. Column 3 holds stock and column 4 the price per hundred units.
                old_zonehqcredits = Val(game.Data.StringListObj(verbs_idx).GetData2(0, i_list, 1, sourcecmdr_idx, 3))
                itemprice = Val(game.Data.StringListObj(verbs_idx).GetData2(0, i_list, 1, sourcecmdr_idx, 4))
                i_title = game.Data.StringListObj(generals_idx).GetData(0, sourcecmdr_idx, 1)

                ' Column 1 of the adjectives row for i_list holds the credits of that market.
                Dim temp_zonehqcredits As Integer = Val(game.Data.StringListObj(adjectives_idx).GetData(0, i_list, 1))

                ' The market's stock falls by the slider amount. The same amount is added to the
                ' HQ unit in mode 1, or to the zone location in mode 2.
                old_zonehqcredits = old_zonehqcredits - ui_slider
                game.Data.StringListObj(verbs_idx).SetData2(0, i_list, 1, sourcecmdr_idx, 3, old_zonehqcredits, False)
                If ui_tradetype = 1 Then
                    game.Data.UnitObj(demo_rel).items.list.AddWeight(ui_choice, ui_slider, 0, 0, 0, 0, 0, True, False, False)
                Else
                    game.Data.LocObj(targetlocidx).items.list.AddWeight(ui_choice, ui_slider, 0, 0, 0, 0, 0, True, False, False)
                End If


                ' The cost is price × quantity / 100, rounded up. A bargain bonus then takes off a
                ' quarter of modifier percent, rounded down. Example: price 250, slider 30 gives
                ' 75. With modifier 15, floor(75 × 0.25 × 0.15) = 2, so the cost is 73.
                Dim totalcost As Integer = Math.Ceiling(itemprice * ui_slider / 100)
                Dim reductionmessage As String = ""
                If modifier > 0 Then
                    Dim reduction As Integer = Math.Floor(totalcost * 0.25 * modifier / 100)
                    If reduction > 0 Then
                        totalcost = totalcost - reduction
                        If ui_tradetype = 1 Then
                            reductionmessage = reductionmessage & "SHQ Commander managed to reduce the price with " & reduction.ToString & " Credits in the final bargain."
                        ElseIf ui_tradetype = 2 Then
                            reductionmessage = reductionmessage & "Governor managed to reduce the price with " & reduction.ToString & " Credits in the final bargain."
                        End If
                    End If
                End If

                'UPDATE
                desthq_credits = desthq_credits - totalcost
                ' The market receives exactly what the regime pays. Both lists are written back,
                ' using the cost after any reduction.
                temp_zonehqcredits = temp_zonehqcredits + totalcost

                game.Data.StringListObj(adjectives_idx).SetData(0, i_list, 1, temp_zonehqcredits, False)
                game.Data.StringListObj(speechtext_idx).SetData2(0, regime_id, 1, "credits", 2, desthq_credits, False)


                ' The reduction message, if there is one, is placed in front of the purchase
                ' summary with no separator.
                Dim cl_explanation As String = reductionmessage & "You bought " & ui_slider.ToString & " " & i_title & ". This cost a total of " & totalcost.ToString & " credits."
                If ui_tradetype = 2 Then
                    cl_explanation = cl_explanation & vbCrLf & "Note that these Items have been added to Zone Inventory."
                End If
                ' A history row is added only when the list exists. Buys carry "24" and sells "23"
                ' in the fourth field, along with market row, round, turn, item, quantity,
                ' credits, zone and regime.
                If questionsandanswers_idx > 0 Then game.Data.StringListObj(questionsandanswers_idx).AddRowWithData(i_list.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "24", "", sourcecmdr_idx.ToString, ui_slider.ToString, totalcost.ToString, hex_id.ToString, regime_id.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                Helper_Vidcom_Text(cl_explanation, False)

            ElseIf ui_curtab = 2 Then
                Dim i_list As Integer
                If ui_tradetype = 1 Then
                    i_list = Val(game.Data.StringListObj(names_idx).GetData(0, hex_id, 1))
                ElseIf ui_tradetype = 2 Then
                    i_list = Val(game.Data.StringListObj(names_idx).GetData(0, desthex_id, 1))
                End If
                Dim existingcommodity As Integer = 0
                ' The sell price scales a base value by 0.75 plus the regime's commerce value
                ' divided by 1000. AI regimes take the base from column 4 and human regimes from
                ' column 7. Example: commerce 100 and base 200 give 0.85 × 200 = 170.
                If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                    existingcommodity = 1 * Val(game.Data.StringListObj(verbs_idx).GetData2(0, i_list, 1, sourcecmdr_idx, 4))
                    Dim regime_commerce As Integer = Val(game.Data.StringListObj(speechtext_idx).GetData2(0, regime_id, 1, "commerce", 2))
                    Dim zz As Single = regime_commerce / 1000
                    itemprice = (0.75 + zz) * existingcommodity
                Else
                    existingcommodity = 1 * Val(game.Data.StringListObj(verbs_idx).GetData2(0, i_list, 1, sourcecmdr_idx, 7))
                    Dim regime_commerce As Integer = Val(game.Data.StringListObj(speechtext_idx).GetData2(0, regime_id, 1, "commerce", 2))
                    Dim zz As Single = regime_commerce / 1000
                    itemprice = (0.75 + zz) * existingcommodity
                End If

                i_title = game.Data.StringListObj(generals_idx).GetData(0, sourcecmdr_idx, 1)

                'SHQ HAS THE MONEY
                Dim old_zonehqcredits As Integer
                old_zonehqcredits = Val(game.Data.StringListObj(adjectives_idx).GetData(0, i_list, 1))
                ' Selling raises the market's stock in column 3 by the sold quantity.
                Dim temp_zoneitemdata As Integer = Val(game.Data.StringListObj(verbs_idx).GetData2(0, i_list, 1, sourcecmdr_idx, 3))
                temp_zoneitemdata = temp_zoneitemdata + ui_slider
                game.Data.StringListObj(verbs_idx).SetData2(0, i_list, 1, sourcecmdr_idx, 3, temp_zoneitemdata, False)

                'UPDATE
                Dim old_record As Integer = 0
                ' Column 8 accumulates the total quantity this market has bought for the item.
                ' When the list is narrower than 8 columns, a column is added first and the
                ' running total starts at 0.
                If game.Data.StringListObj(verbs_idx).Width >= 8 Then
                    old_record = Val(game.Data.StringListObj(verbs_idx).GetData2(0, i_list, 1, sourcecmdr_idx, 8))
                Else
                    game.Data.StringListObj(verbs_idx).AddCol(7, "New Col")
                End If
                old_record = old_record + ui_slider
                game.Data.StringListObj(verbs_idx).SetData2(0, i_list, 1, sourcecmdr_idx, 8, old_record, False)

                ' The sold items leave the HQ unit in mode 1, or the zone location in mode 2.
                If ui_tradetype = 1 Then
                    game.Data.UnitObj(demo_rel).items.list.RemoveWeight(ui_choice, ui_slider, 0, 0, 0, 0, 0, True, False, True)
                Else
                    game.Data.LocObj(targetlocidx).items.list.RemoveWeight(ui_choice, ui_slider, 0, 0, 0, 0, 0, True, False, True)
                End If

                ' Revenue is price × quantity / 100, rounded up. Example: 170 × 30 / 100 = 51.
                Dim totalcost_regime As Integer = Math.Ceiling(itemprice * ui_slider / 100)
                Dim reductionmessage As String = ""
                If modifier > 0 Then
                    ' The bonus is worked out from the unscaled base value: floor(base ×
                    ' quantity/100 × 0.25 × modifier/100). Example: 200 × 0.3 × 0.25 × 0.15 =
                    ' 2.25, which floors to 2.
                    Dim reduction As Integer = Math.Floor(existingcommodity * (ui_slider / 100) * 0.25 * modifier / 100)
                    If reduction > 0 Then
                        ' The bonus is cut so that revenue plus bonus does not exceed the market's
                        ' credits. The message is only added while the cut bonus stays positive.
                        If totalcost_regime + reduction > old_zonehqcredits Then reduction = old_zonehqcredits - totalcost_regime
                        totalcost_regime = totalcost_regime + reduction
                        If ui_tradetype = 1 Then
                            If reduction > 0 Then reductionmessage = reductionmessage & "SHQ Commander managed to increase the price with " & reduction.ToString & " Credits in the final bagain."
                        Else
                            If reduction > 0 Then reductionmessage = reductionmessage & "Governor managed to increase the price with " & reduction.ToString & " Credits in the final bagain."
                        End If
                    End If
                End If


                'selling
                desthq_credits = desthq_credits + totalcost_regime
                ' The market pays the revenue, and its credits are clamped at 0. The regime
                ' receives the full revenue whatever the clamp does.
                old_zonehqcredits = old_zonehqcredits - totalcost_regime

                If 0 > old_zonehqcredits Then old_zonehqcredits = 0
                game.Data.StringListObj(adjectives_idx).SetData(0, i_list, 1, old_zonehqcredits, False)


                game.Data.StringListObj(speechtext_idx).SetData2(0, regime_id, 1, "credits", 2, desthq_credits, False)

                Dim cl_explanation As String = reductionmessage & "You sold " & ui_slider.ToString & " " & i_title & ". This resulted in a revenue of " & totalcost_regime.ToString & " credits."
                If ui_tradetype = 2 Then
                    cl_explanation = cl_explanation & vbCrLf & "Note that the sold Items have been taken from Zone Inventory."
                End If
                If questionsandanswers_idx > 0 Then game.Data.StringListObj(questionsandanswers_idx).AddRowWithData(i_list.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "23", "", sourcecmdr_idx.ToString, ui_slider.ToString, totalcost_regime.ToString, hex_id.ToString, regime_id.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                Helper_Vidcom_Text(cl_explanation, False)

            End If


            ' The buttons are added once after either tab, including when the tab is neither 1 nor
            ' 2.
            helper_vidcom_buttons(Nothing, False)
        End If

        ' The input counter is reset on every exit, including when no trade was made.
        game.EditObj.UDSinputCounter = -1
    End Sub

End Class
