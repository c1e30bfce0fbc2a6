' Grants and revokes leader feats for a character, and routes numbered hardcoded scripts to the
' matching handlers on this partial class. Both feat routines follow the same pattern. Each looks
' up the same pair of string lists through CheckStringlistID and GetStringListByID, writes a line
' to the character's leader log, and then adds or deletes the row that pairs the character with
' the feat. ExecHardcodedScript is a flat table of number-to-handler checks that passes its
' feedback argument on, and it ignores any number without a block.
Imports System.Math


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Records that a character holds a feat by adding one row to the character-feat list, keyed by
    ''' the character id in column 0 and the feat id in column 1.
    ''' </summary>
    Sub ExecHardcoded_GiveFeat(ByVal charId As Integer, ByVal featId As Integer)


        ' The two lists are looked up again on every call rather than cached, so each call sees
        ' whatever list index GetStringListByID returns at that moment.
        Dim charFeatStringId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))

        Dim leaderFeatListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 377, 0, 0))

        ' The feat name comes from the leader feat list and is used only for the log text, not for
        ' the stored row.
        Dim featName As String = game.Data.StringListObj(leaderFeatListId).GetData(0, featId, 1)

        ' The log line is written before the duplicate check, so granting a feat the character
        ' already has still logs a "Received" entry even though no row is added.
        AddLeaderLog(charId, "Received Leader Feat '" & featName & "'.")


        ' The search uses the same two columns the new row fills below (0 = character, 1 = feat),
        ' which is what lets it find rows this method created.
        Dim id As Integer = game.Data.StringListObj(charFeatStringId).FindRow2(0, charId, 1, featId)

        ' A negative result is treated as no existing pair. Skipping the add in every other case
        ' keeps at most one row per character and feat from this method.
        If id < 0 Then

            ' Only the first two cells carry data: the ids converted to strings, matching how the
            ' search compares them. Every remaining cell is padded with an empty string.
            game.Data.StringListObj(charFeatStringId).AddRowWithData(charId.ToString, featId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

        End If

    End Sub

    ''' <summary>
    ''' Reverses ExecHardcoded_GiveFeat by deleting the character-feat row, using the same list
    ''' lookups and the same column layout.
    ''' </summary>
    Sub ExecHardcoded_RemoveFeat(ByVal charId As Integer, ByVal featId As Integer)


        Dim charFeatStringId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))

        Dim leaderFeatListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 377, 0, 0))

        Dim featName As String = game.Data.StringListObj(leaderFeatListId).GetData(0, featId, 1)

        ' As in the grant, the log line comes first and does not depend on the row existing, so
        ' removing a feat the character never had still logs "Lost".
        AddLeaderLog(charId, "Lost Leader Feat '" & featName & "'.")


        ' Only the single row index returned here is removed. This matches GiveFeat's rule of
        ' adding at most one row per pair.
        Dim id As Integer = game.Data.StringListObj(charFeatStringId).FindRow2(0, charId, 1, featId)

        ' A negative index means no row was found, so the list is left untouched rather than being
        ' asked to remove an invalid row.
        If id >= 0 Then

            game.Data.StringListObj(charFeatStringId).RemoveRow(id)

        End If


    End Sub

    ''' <summary>
    ''' Each number is tested in its own If block rather than an ElseIf chain, so every test runs on
    ''' each call. Because all the numbers listed here are distinct, at most one handler runs. A
    ''' number that appears twice would run both handlers in listed order.
    ''' </summary>
    Sub ExecHardcodedScript(ByVal hardcodedScriptNr As Integer, ByVal feedback As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        ' Each handler receives the feedback value unchanged. Apart from the block for 522, no
        ' other argument is forwarded.
        If hardcodedScriptNr = 105 Then

            Hardcoded_Gui_Order_Bar(feedback)

        End If

        If hardcodedScriptNr = 101 Then

            Hardcoded_Gui_Zone_Bottom(feedback)

        End If

        If hardcodedScriptNr = 530 Then

            Hardcoded_Gui_Zone2_Bottom(feedback)

        End If

        If hardcodedScriptNr = 544 Then

            Hardcoded_Gui_Zone3_Bottom(feedback)

        End If

        If hardcodedScriptNr = 567 Then

            Hardcoded_Gui_Zone4_Bottom(feedback)

        End If

        If hardcodedScriptNr = 568 Then

            Hardcoded_Flag_Info(feedback)

        End If

        If hardcodedScriptNr = 531 Then

            Hardcoded_Gui_Char_Popup(feedback)

        End If

        If hardcodedScriptNr = 546 Then

            Hardcoded_Gui_Call_Popup(feedback)

        End If

        If hardcodedScriptNr = 547 Then


            ' Several features use adjacent numbers for a Popup handler and a Commence or Step
            ' handler (for example 506/507 and 518–520). This method maps each number
            ' independently and keeps no state between the calls.
            Hardcoded_Gui_Call_Commence(feedback)

        End If

        If hardcodedScriptNr = 548 Then

            Hardcoded_Gui_OobDetail_Popup(feedback)

        End If

        If hardcodedScriptNr = 549 Then


            Hardcoded_Gui_OobDetail_Commence(feedback)

        End If

        If hardcodedScriptNr = 537 Then

            Hardcoded_Gui_Relieve_Popup(feedback)

        End If

        If hardcodedScriptNr = 538 Then


            Hardcoded_Gui_Relieve_Commence(feedback)

        End If

        If hardcodedScriptNr = 106 Then

            Hardcoded_Gui_Construction_Popup(feedback)

        End If

        If hardcodedScriptNr = 107 Then

            Hardcoded_Gui_ConstructionCommence(feedback)

        End If

        If hardcodedScriptNr = 535 Then

            Hardcoded_Gui_Construction_Zone(feedback)

        End If

        If hardcodedScriptNr = 569 Then

            Hardcoded_Gui_Asset_Change_Zone(feedback)

        End If

        If hardcodedScriptNr = 130 Then

            Hardcoded_Gui_Clear(feedback)

        End If

        If hardcodedScriptNr = 506 Then

            Hardcoded_Gui_DeclareWar_Popup(feedback)

        End If

        If hardcodedScriptNr = 507 Then

            Hardcoded_Gui_DeclareWar_Commence(feedback)

        End If

        If hardcodedScriptNr = 509 Then

            Hardcoded_Gui_FoundCity_Commence(feedback)

        End If

        If hardcodedScriptNr = 508 Then

            Hardcoded_Gui_FoundCity_Popup(feedback)

        End If

        If hardcodedScriptNr = 518 Then

            Hardcoded_Gui_ReplacementTroops_Popup(feedback)

        End If

        If hardcodedScriptNr = 519 Then

            Hardcoded_Gui_ReplacementTroops_Step1(feedback)

        End If

        If hardcodedScriptNr = 520 Then

            Hardcoded_Gui_ReplacementTroops_Commence(feedback)

        End If

        If hardcodedScriptNr = 521 Then

            Hardcoded_Gui_ProduceOob_Popup(feedback)

        End If

        If hardcodedScriptNr = 578 Then

            Hardcoded_Gui_ProduceOob_Continue(feedback)

        End If

        If hardcodedScriptNr = 522 Then

            ' This is the only handler called with a second argument, which is fixed at 5 here
            ' rather than taken from the parameters.
            Hardcoded_Gui_ProduceOob_Commence(feedback, 5)

        End If

        If hardcodedScriptNr = 523 Then '523

            Hardcoded_Gui_Unit_Bottom(feedback)

        End If


        If hardcodedScriptNr = 524 Then

            Hardcoded_Gui_Unit_Detail_Popup(feedback)

        End If

        If hardcodedScriptNr = 527 Then

            Hardcoded_Gui_Trade_Popup(feedback)

        End If

        If hardcodedScriptNr = 528 Then

            Hardcoded_Gui_Trade_Commence(feedback)

        End If

        If hardcodedScriptNr = 540 Then

            Hardcoded_Gui_CardMapSelect(feedback)

        End If
        If hardcodedScriptNr = 541 Then

            Hardcoded_Gui_CardPlay(feedback)

        End If
        If hardcodedScriptNr = 542 Then

            Hardcoded_Gui_Ammo_Popup(feedback)

        End If
        If hardcodedScriptNr = 543 Then

            Hardcoded_Gui_Ammo_Commence(feedback)

        End If

        If hardcodedScriptNr = 551 Then

            Hardcoded_Gui_Colonist_Popup(feedback)

        End If
        If hardcodedScriptNr = 552 Then

            Hardcoded_Gui_Colonist_Commence(feedback)

        End If
        If hardcodedScriptNr = 559 Then

            Hardcoded_Gui_Model_Popup(feedback)

        End If

        If hardcodedScriptNr = 560 Then

            Hardcoded_Gui_Tech_Popup(feedback)

        End If

        If hardcodedScriptNr = 561 Then

            Hardcoded_Gui_AssetType_Popup(feedback)

        End If

        If hardcodedScriptNr = 562 Then

            Hardcoded_Gui_OobType_Popup(feedback)

        End If
        If hardcodedScriptNr = 563 Then '563

            Hardcoded_Gui_ModelType_Popup(feedback)

        End If

        If hardcodedScriptNr = 564 Then '564

            Hardcoded_Gui_Sf_Popup(feedback)

        End If

        If hardcodedScriptNr = 565 Then '565

            Hardcoded_Gui_Attach_Popup(feedback)

        End If

        If hardcodedScriptNr = 571 Then '571

            Hardcoded_Gui_ZoneSHQ_Popup(feedback)

        End If

        If hardcodedScriptNr = 572 Then '572

            Hardcoded_Gui_ZoneSHQ_Commence(feedback)

        End If

        If hardcodedScriptNr = 575 Then '575

            ' Turn-one customization has two entry points, 575 and 592, each mapped to its own
            ' handler.
            Hardcoded_Customization_Turn1(feedback)

        End If

        If hardcodedScriptNr = 592 Then

            Hardcoded_Customization_Turn1B(feedback)

        End If

        If hardcodedScriptNr = 579 Then '579

            Hardcoded_Gui_Upgrade_Popup(feedback)

        End If

        If hardcodedScriptNr = 580 Then '580

            Hardcoded_Gui_Upgrade_Commence(feedback)

        End If

        If hardcodedScriptNr = 581 Then '581

            Hardcoded_Gui_Replace_Popup(feedback)

        End If

        If hardcodedScriptNr = 582 Then '582

            Hardcoded_Gui_Replace_Commence(feedback)

        End If

        If hardcodedScriptNr = 583 Then '583

            Hardcoded_Gui_Scrap_Popup(feedback)

        End If

        If hardcodedScriptNr = 584 Then '584

            Hardcoded_Gui_Scrap_Commence(feedback)

        End If

        If hardcodedScriptNr = 585 Then

            ' The numbers 585 to 588 reach the four infrastructure handlers for setup, feedback,
            ' implementation and order selection.
            Hardcoded_Lis_Infra_Setup(feedback)

        End If

        If hardcodedScriptNr = 586 Then

            Hardcoded_Lis_Infra_Feedback(feedback)

        End If

        If hardcodedScriptNr = 587 Then

            Hardcoded_Lis_Infra_Implement(feedback)

        End If

        If hardcodedScriptNr = 588 Then

            Hardcoded_Lis_Infra_SelectOrder(feedback)

        End If

        If hardcodedScriptNr = 589 Then

            Hardcoded_Gui_Transfer_Popup(feedback)

        End If

        If hardcodedScriptNr = 590 Then


            Hardcoded_Gui_Transfer_Step1(feedback)

        End If

        If hardcodedScriptNr = 591 Then

            Hardcoded_Gui_Transfer_Commence(feedback)

        End If

        If hardcodedScriptNr = 593 Then '593

            Hardcoded_Gui_MassScrap_Popup(feedback)

        End If

        If hardcodedScriptNr = 594 Then '594

            Hardcoded_Gui_MassScrap_Commence(feedback)

        End If


        ' The mass handlers split across ranges: mass scrap uses 593/594, while mass upgrade and
        ' mass replace start at 846.
        If hardcodedScriptNr = 846 Then

            Hardcoded_Gui_MassUpgrade_Popup(feedback)

        End If

        If hardcodedScriptNr = 847 Then

            Hardcoded_Gui_MassUpgrade_Commence(feedback)

        End If

        If hardcodedScriptNr = 848 Then

            Hardcoded_Gui_MassReplace_Popup(feedback)

        End If

        If hardcodedScriptNr = 849 Then

            Hardcoded_Gui_MassReplace_Commence(feedback)

        End If


        If hardcodedScriptNr = 850 Then

            Hardcoded_Gui_AirBridge_Popup(feedback)

        End If

        If hardcodedScriptNr = 851 Then

            Hardcoded_Gui_Naval_Contract_Details(feedback)

        End If

        If hardcodedScriptNr = 853 Then

            ' 853 is tested before 852. Because the numbers are distinct, this order does not
            ' change which handler runs.
            Hardcoded_Gui_FoundCity_Commence_Makeshift(feedback)

        End If

        If hardcodedScriptNr = 852 Then

            Hardcoded_Gui_FoundCity_Popup_Makeshift(feedback)

        End If


        If hardcodedScriptNr = 1759 Then

            ' 1759 and 1761 are tested here as two separate blocks; 1760 has no block and is
            ' ignored.
            Hardcoded_Gui_Law_Popup(feedback)

        End If

        If hardcodedScriptNr = 1761 Then

            Hardcoded_Gui_Faction_Popup(feedback)

        End If

    End Sub


End Class
