' Builds the replacement-troops popup for either a clicked SHQ or a single clicked unit, using the
' unit and SHQ numbers, the selected tab and the air bridge setting read from UDS keys. It finds
' the SHQ that supplies the unit, climbing at most one HQ level. When the unit stands away from
' that SHQ, it runs two move predictions to find the logistical points and air bridge limits
' between them, and restores the shared TempValue and TempCameFrom maps afterwards. It then adds
' up the requested and reserve weights for each reinforcement type and draws one clickable tab per
' type that has models for this regime. Finally it fills the SE_IO table with the models of the
' selected type, their quality, costs and weight, and blocks the rows whose quality is obsolete or
' that the unit refuses. Clicking a tab or the air bridge flag sends the popup's own event with a
' new NEWTABNR or AIRBRIDGE_MODE value, which redraws the popup with that choice.
Partial Public Class EventRelatedClass

    ' ####################################################################################
    ' ###################################  REPLACEMENTS POPUPS  ##########################
    ' ####################################################################################


    Sub Hardcoded_Gui_ReplacementTroops_Popup(ByVal feedback As Integer)
        Dim i As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim e As Integer
        Dim ml As Integer
        Dim caption As String
        Dim weight1 As Integer
        Dim col As Integer
        Dim row As Integer
        Dim LibX As Integer
        Dim DataX As Integer
        Dim PIC As Integer
        Dim HistoricalUnitNumber As Integer
        Dim eventlib As String = "SE_Data"
        ' Each list handle is resolved once up front, and every later lookup reads rows from these
        ' handles.
        Dim io_listid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim present_listid As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim stringid_templists_equipself As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 123, 0, 0))
        Dim stringid_rptypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 299, 0, 0))
        Dim stringid_retooltypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 160, 0, 0))
        Dim stringid_trooptype_slots1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 148, 0, 0))
        Dim stringid_others As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 144, 0, 0))
        Dim stringid_tooltypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 149, 0, 0))
        Dim stringid_reestablish2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 166, 0, 0))
        Dim stringid_rules As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 225, 0, 0))
        Dim stringid_slots1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 228, 0, 0))
        Dim stringid_backup_prioweight As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventlib, 143, 0, 0))

        Dim regime As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim eventlib_backups As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        Dim BaseRegime As Integer
        ' The regime's row in the backup priority list gives a type index, and the backup list
        ' maps that index to BaseRegime. BaseRegime is written into each table row's data;
        ' BaseSFType is later reused to hold the selected reinforcement type.
        Dim BaseSFType As Integer = CInt(Val(game.Data.StringListObj(stringid_backup_prioweight).GetData(0, regime, 2)))
        BaseRegime = CInt(Val(game.Data.StringListObj(eventlib_backups).GetData(0, BaseSFType, 1)))

        Dim ButtonSHQNr As Integer = CInt(Val(CheckUDSKey("SHQNR", "", 0, 0)))
        Dim ButtonUnitNr As Integer = CInt(Val(CheckUDSKey("UNR", "", 0, 0)))
        ' A NEWTABNR sent by a tab click wins over the stored TABNR. Values below 1 fall back to
        ' TABNR, and if that is also below 1 the first type with models becomes the tab further
        ' down.
        Dim ButtonTabNr As Integer = CInt(Val(CheckUDSKey("NEWTABNR", "", 0, 0)))
        Dim airbridge_mode As Integer = CInt(Val(CheckUDSKey("AIRBRIDGE_MODE", "", 0, 0)))
        If airbridge_mode < 0 Then airbridge_mode = 0
        If ButtonTabNr < 1 Then
            ButtonTabNr = CInt(Val(CheckUDSKey("TABNR", "", 0, 0)))
        End If
        Dim x As Integer
        Dim y As Integer
        Dim UnitHQ As Integer
        ' The popup is anchored on the SHQ's hex when an SHQ was clicked, otherwise on the unit's
        ' hex. These x and y are also compared with the SHQ position when the best supply
        ' coordinate is picked.
        If ButtonSHQNr > -1 Then
            x = game.Data.UnitObj(ButtonSHQNr).X
            y = game.Data.UnitObj(ButtonSHQNr).Y
        Else
            x = game.Data.UnitObj(ButtonUnitNr).X
            y = game.Data.UnitObj(ButtonUnitNr).Y
        End If
        ExecKey(present_listid, "SHQNR", ButtonSHQNr.ToString, "", "")
        ExecKey(present_listid, "UNR", ButtonUnitNr.ToString, "", "")
        ExecKey(present_listid, "X", x.ToString, "", "")
        ExecKey(present_listid, "Y", y.ToString, "", "")

        Dim eventid_returnresult As Integer

        ' The produce event doubles as the return event, so tab clicks, the air bridge flag and
        ' Cancel all send this same event with different keys.
        Dim eventid_click_produce As Integer = CheckGetEventByLib("SE_Present", 518, 0, 0)
        eventid_returnresult = eventid_click_produce

        Dim eventid_selectmodeltype As Integer
        Dim eventid_modelsort As Integer = CheckGetEventByLib("SE_Present", 564, 0, 0)
        SetUDSKey("POPUP", 1)       ' Set the variable that defines that the Produce popup is present
        ' The IO buffer is cleared before anything is added, and the hidden SHQNR, UNR and TABNR
        ' values go with the next event so the redraw knows its context.
        IO_AddClear()
        IO_AddHidden("SHQNR", ButtonSHQNr)
        IO_AddHidden("UNR", ButtonUnitNr)
        IO_AddHidden("TABNR", ButtonTabNr)

        Dim SHQUnitID As Integer = -1
        ' The supplying SHQ is the unit's direct HQ, or that HQ's own HQ if it has one. Only one
        ' level is climbed, so for the chain unit → HQ 5 → HQ 2 → HQ 1 the result is 2. In SHQ
        ' mode the clicked SHQ is used as is.
        If ButtonUnitNr > -1 Then
            UnitHQ = game.Data.UnitObj(ButtonUnitNr).HQ
            If UnitHQ > -1 Then   ' Unit has an HQ directly assigned
                SHQUnitID = UnitHQ
                If game.Data.UnitObj(SHQUnitID).HQ > -1 Then
                    SHQUnitID = game.Data.UnitObj(SHQUnitID).HQ ' SHQ is under another SHQ --> Army
                End If
            End If
        Else
            SHQUnitID = ButtonSHQNr
        End If
        ' With no supplying SHQ only the heading and a notice are drawn, and the method returns
        ' before any list or table work.
        If SHQUnitID < 0 Then
            caption = "Produce Replacement Troops"
            IO_AddText(caption, 30, 40, 1140, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
            caption = "Unit does not have any SHQ. Replacement Troops not possible."
            IO_AddText(caption, 30, 100, 1140, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Exit Sub
        End If

        Dim movePoints As Integer = 0
        Dim transfer_data As Integer = 0
        Dim damage_perc As Integer = 0
        Dim YesMove As Boolean = False


        ' The route check runs only for a single unit that is not on its SHQ's hex. Otherwise
        ' movePoints, transfer_data and damage_perc stay 0 and YesMove stays False, so no
        ' logistics text is shown.
        If ButtonUnitNr > -1 Then
            If Not (game.Data.UnitObj(ButtonUnitNr).X = game.Data.UnitObj(SHQUnitID).X And game.Data.UnitObj(ButtonUnitNr).Y = game.Data.UnitObj(SHQUnitID).Y) Then
                YesMove = True
                ' Both move predictions below overwrite TempValue(0) and TempCameFrom(0), which
                ' other code shares, so they are copied here and written back once the results are
                ' read. The copy loops run to MapWidth and MapHeight inclusive.
                Dim t1 As MapMatrix2 = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                Dim t2 As MapMatrix2Coordinate = New MapMatrix2Coordinate(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                For ax = 0 To game.Data.MapObj(0).MapWidth
                    For ay = 0 To game.Data.MapObj(0).MapHeight
                        t1.Value(ax, ay) = game.EditObj.TempValue(0).Value(ax, ay)
                        t2.Value(ax, ay) = game.EditObj.TempCameFrom(0).Value(ax, ay)
                    Next
                Next
                HistoricalUnitNumber = game.Data.UnitObj(ButtonUnitNr).Historical
                Dim t3 As CoordList = New CoordList()
                Dim UnitMoveVisibleAmount As Integer = game.Data.HistoricalUnitObj(HistoricalUnitNumber).GiveHisVarValue(71)
                Dim UnitViewRange As Integer = game.Data.HistoricalUnitObj(HistoricalUnitNumber).GiveHisVarValue(72)

                ' This fills TempValue(0) with movement values from the unit's hex, with a reach
                ' of twice the unit's visible move amount.
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, UnitViewRange, 0, UnitMoveVisibleAmount * 2, game.Data.UnitObj(ButtonUnitNr).X, game.Data.UnitObj(ButtonUnitNr).Y, game.Data.UnitObj(ButtonUnitNr).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                ' The unit's own hex is always a candidate, at full weight 100, even if the
                ' prediction marks no cell.
                t3.AddCoord(game.Data.UnitObj(ButtonUnitNr).X, game.Data.UnitObj(ButtonUnitNr).Y, 0, 0, 100)
                For cx = 0 To game.Data.MapObj(0).MapWidth
                    For cy = 0 To game.Data.MapObj(0).MapHeight
                        ' A hex becomes a candidate only when its predicted value a is within
                        ' UnitMoveVisibleAmount. With an amount of 10, a cell at 7 is added and a
                        ' cell at 12 is skipped, even though the prediction reached it.
                        If game.EditObj.TempValue(0).Value(cx, cy) > 0 Then
                            a = game.EditObj.TempValue(0).Value(cx, cy)
                            b = 0
                            c = b
                            d = 0
                            If c <= UnitMoveVisibleAmount Then d = 100 Else If c < UnitMoveVisibleAmount * 2 Then d = 100 - CInt((100 * (c - UnitMoveVisibleAmount)) / UnitMoveVisibleAmount)
                            If a <= UnitMoveVisibleAmount Then t3.AddCoord(cx, cy, 0, 100, d)
                        End If
                    Next
                Next


                ' The logistics prediction starts from the SHQ. Only when air is enabled does it
                ' pass the air option and the air bridge mode flag, so the best-size air bridge
                ' choice has an effect only in that case.
                If game.EventRelatedObj.Helper_AirEnabled() Then
                    game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(SHQUnitID).X, game.Data.UnitObj(SHQUnitID).Y, game.Data.UnitObj(SHQUnitID).Map, -1, False, False, True, 0, 999, airbridge_mode = 1, False, False, -1)
                Else
                    game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(SHQUnitID).X, game.Data.UnitObj(SHQUnitID).Y, game.Data.UnitObj(SHQUnitID).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                End If
                ' From the candidate hexes around the unit, the one best linked to the SHQ's
                ' logistics spread is chosen.
                Dim coord1 As Coordinate = game.ProcessingObj.LIS_GetUnitBestCoordinate(t3, 0, False, -1, -1)
                ' If the popup's anchor is the SHQ hex itself, that hex replaces the chosen
                ' coordinate and counts as on the map.
                If x = game.Data.UnitObj(SHQUnitID).X And y = game.Data.UnitObj(SHQUnitID).Y Then
                    coord1.x = x
                    coord1.y = y
                    coord1.onmap = True
                End If

                movePoints = 0
                ' movePoints is the lowest logistical points along the path from the chosen hex to
                ' the SHQ. It stays 0 when no hex was found, and any value below 1 is clamped to
                ' 0.
                If coord1.onmap Then movePoints = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(coord1.x, coord1.y, game.Data.UnitObj(SHQUnitID).X, game.Data.UnitObj(SHQUnitID).Y, True, 0, 1)
                If movePoints < 1 Then movePoints = 0
                ' The air bridge size limit (data2) and the transfer damage (penalty) are read at
                ' the unit's hex. This must happen before the maps are restored below, because
                ' after that TempCameFrom no longer holds these results.
                If game.EventRelatedObj.Helper_AirEnabled() Or game.EventRelatedObj.Helper_NavyEnabled() Then
                    transfer_data = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(ButtonUnitNr).X, game.Data.UnitObj(ButtonUnitNr).Y).data2
                    damage_perc = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(ButtonUnitNr).X, game.Data.UnitObj(ButtonUnitNr).Y).penalty
                End If

                For dx = 0 To game.Data.MapObj(0).MapWidth
                    For dy = 0 To game.Data.MapObj(0).MapHeight
                        game.EditObj.TempValue(0).Value(dx, dy) = t1.Value(dx, dy)
                        game.EditObj.TempCameFrom(0).Value(dx, dy) = t2.Value(dx, dy)
                    Next
                Next
            End If
        End If


        Dim TempList As SimpleList = New SimpleList()
        Dim SHQSpaceList As SimpleList = New SimpleList()
        Dim UnitSpaceList As SimpleList = New SimpleList()
        Dim ModelList As SimpleList
        Dim RTCount As Integer
        Dim SFTypeNr As Integer
        Dim SFWeight As Integer
        Dim SFNr As Integer
        Dim txt2 As String
        Dim txt As String
        Dim modelname As String
        Dim b1 As Integer
        Dim b2 As Integer
        Dim b3 As Integer
        Dim b4 As Integer
        Dim b5 As Integer
        Dim b6 As Integer
        Dim b7 As Integer
        Dim extratype As Integer

        ' In SHQ mode, TempList sums the request weights of every own-regime, non-predefined unit
        ' in the SHQ's chain whose historical var 11 is below 1. SHQSpaceList sums the quantity
        ' the SHQ holds for each reinforcement type.
        If ButtonSHQNr > -1 Then
            ' This call fills each unit's tempRequestItems, so it must run before those lists are
            ' summed.
            game.ProcessingObj.LIS_UnitAutoReinforceSetTempLists(ButtonSHQNr, False)
            For t = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(t).Regime = game.Data.Turn And game.Data.UnitObj(t).PreDef = -1 Then
                    If game.HandyFunctionsObj.IsUnitInHQChain(t, ButtonSHQNr) Then
                        HistoricalUnitNumber = game.Data.UnitObj(t).Historical
                        If game.Data.HistoricalUnitObj(HistoricalUnitNumber).GiveHisVarValue(11) < 1 Then
                            TempList.AddWeight(game.Data.UnitObj(t).tempRequestItems)
                        End If
                    End If
                End If
            Next
            ' Subformations whose type has no reinforcement type (-1) or that have zero quantity
            ' are not counted.
            For j = 0 To game.Data.UnitObj(ButtonSHQNr).SFCount
                SFNr = game.Data.UnitObj(ButtonSHQNr).SFList(j)
                SFTypeNr = game.Data.SFObj(SFNr).Type
                RTCount = game.Data.SFTypeObj(SFTypeNr).ReinforcementType
                SFWeight = game.Data.SFObj(SFNr).Qty
                If RTCount > -1 And SFWeight > 0 Then SHQSpaceList.AddWeight(RTCount, SFWeight, 0, 0, 0, 0, 0, True, False, False)
            Next
        ElseIf ButtonUnitNr > -1 Then
            game.ProcessingObj.LIS_UnitAutoReinforceSetTempLists(ButtonUnitNr, False)
            TempList.AddWeight(game.Data.UnitObj(ButtonUnitNr).tempRequestItems)
            For j = 0 To game.Data.UnitObj(ButtonUnitNr).SFCount
                SFNr = game.Data.UnitObj(ButtonUnitNr).SFList(j)
                SFTypeNr = game.Data.SFObj(SFNr).Type
                RTCount = game.Data.SFTypeObj(SFTypeNr).ReinforcementType
                SFWeight = game.Data.SFObj(SFNr).Qty
                If RTCount > -1 And SFWeight > 0 Then UnitSpaceList.AddWeight(RTCount, SFWeight, 0, 0, 0, 0, 0, True, False, False)
            Next
        End If
        IO_AddTemporaryPic(15, 25, 1130, 450, "shadow/interface/replacementpopup1.png", Color.White, 0, "", -1, "", -1)
        caption = "Produce Replacement Troops"
        IO_AddText(caption, 30, 40, 1140, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        If ButtonUnitNr > -1 Then
            IO_AddUnitPic(126, 90, 0, ButtonUnitNr, False)
            IO_AddTextCenter(game.Data.UnitObj(ButtonUnitNr).Name, 20, 90 + 76, 270, IO_ColNr.Black, IO_FontNr.Regular)
        ElseIf ButtonSHQNr > -1 Then
            IO_AddUnitPic(126, 90 + 7, 0, ButtonSHQNr, False)
        End If


        ' Marks reinforcement types whose tab has already been drawn, so a type matched by several
        ' rules gets only one tab.
        Dim fresh_reinfraw(game.Data.ReinfCounter + 100) As Boolean
        Dim x1 As Integer = 31
        Dim y1 As Integer = 90 + 123
        Dim is_selected_empty As Boolean = False
        ' For each reinforcement type j, a rule row matches when its column 9 equals j or its
        ' column 0 code lies in 101..129. Codes in that range match every j.
        For j = 0 To game.Data.ReinfCounter
            For row = 0 To game.Data.StringListObj(stringid_rules).Length
                c = CInt(Val(game.Data.StringListObj(stringid_rules).Data(row, 0)))
                d = CInt(Val(game.Data.StringListObj(stringid_rules).Data(row, 9)))
                caption = game.Data.StringListObj(stringid_rules).Data(row, 1)
                If j = d Or (c >= 101 And c <= 129) Then
                    ModelList = New SimpleList()
                    ' A slot counts when its rule code and regime match, it has a model id, and
                    ' that model's theater is below 2 or its reinforcement type is j. ModelList is
                    ' used only to test whether any such slot exists.
                    For col = 0 To game.Data.StringListObj(stringid_slots1).Length
                        LibX = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 0)))
                        a = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 1)))
                        b = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 2)))
                        e = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 4)))
                        weight1 = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 5)))
                        If weight1 > 0 And a = c And b = regime Then
                            SFTypeNr = game.HandyFunctionsObj.GetSFTypeByID(weight1)
                            If game.Data.SFTypeObj(SFTypeNr).Theater < 2 Or game.Data.SFTypeObj(SFTypeNr).ReinforcementType = j Then
                                ModelList.Add(col, e, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    If ModelList.Counter > -1 Then
                        If Not fresh_reinfraw(j) Then
                            fresh_reinfraw(j) = True
                            ' When no tab was chosen, the first type that has models becomes the
                            ' selected tab.
                            If ButtonTabNr < 1 Then
                                ButtonTabNr = j + 1
                            End If

                            If ButtonSHQNr > -1 Then
                                ' Weights are scaled by the type's ReinfRatio for display. A
                                ' missing weight of 3 with a ratio of 10 shows as 30.
                                i = TempList.FindWeight(j, -1, -1, -1, -1, -1) * game.Data.ReinfRatio(j)
                                ml = SHQSpaceList.FindWeight(j, -1, -1, -1, -1, -1) * game.Data.ReinfRatio(j)
                                caption = "Units under SHQ are missing " & i.ToString & " of this Reinforcement Type." & vbCrLf & "SHQ has " & ml.ToString & " in reserve."

                                ' The selected tab uses the highlighted picture and has no event.
                                ' Any other tab sends the return event with NEWTABNR set to j + 1,
                                ' which selects it on redraw. Each tab moves y1 down by 56.
                                If ButtonTabNr - 1 = j Then
                                    IO_AddTemporaryPic(x1, y1, 271, 56, "shadow/interface/replacementpopup3.png", Color.White, 0, "Selected Model Type" & vbCrLf & caption, -1, "", -1)
                                Else
                                    IO_AddTemporaryPic(x1, y1, 271, 56, "shadow/interface/replacementpopup2.png", Color.White, 0, "Click to select these Model Types" & vbCrLf & caption, eventid_returnresult, "NEWTABNR", j + 1)
                                End If

                                IO_AddTextCenter(game.Data.ReinfName(j), x1, y1 - 5, 271, IO_ColNr.Black, IO_FontNr.SmallerHeader)
                                caption = ml.ToString & "/" & i.ToString
                                IO_AddTextCenter(caption, x1, y1 + 20, 271, IO_ColNr.Black, IO_FontNr.Regular)
                                y1 += 56
                            End If


                            ' In unit mode a type gets a tab only when the unit has or requests
                            ' something of it. For example, with i = 20 requested and ml = 30
                            ' present, the text reads 30/50.
                            If ButtonSHQNr < 0 And ButtonUnitNr > -1 Then
                                i = TempList.FindWeight(j, -1, -1, -1, -1, -1) * game.Data.ReinfRatio(j)
                                ml = UnitSpaceList.FindWeight(j, -1, -1, -1, -1, -1) * game.Data.ReinfRatio(j)
                                If i + ml > 0 Then
                                    caption = ml.ToString & " present of " & (i + ml).ToString &
                                              " ideal total." & vbCrLf &
                                              i.ToString & " replacements are requested."

                                    ' If the selected tab turned out empty, selection moves to the
                                    ' next non-empty type drawn, and the options table below
                                    ' follows that choice. If no later type is non-empty, the
                                    ' selection stays on the empty type.
                                    If is_selected_empty Then
                                        ButtonTabNr = j + 1
                                        is_selected_empty = False
                                    End If

                                    If ButtonTabNr - 1 = j Then
                                        IO_AddTemporaryPic(x1, y1, 271, 56, "shadow/interface/replacementpopup3.png", Color.White, 0, "Selected Model Type" & vbCrLf & caption, -1, "", -1)
                                    Else
                                        IO_AddTemporaryPic(x1, y1, 271, 56, "shadow/interface/replacementpopup2.png", Color.White, 0, "Click to select these Model Types" & vbCrLf & caption, eventid_returnresult, "NEWTABNR", j + 1)
                                    End If

                                    IO_AddTextCenter(game.Data.ReinfName(j), x1, y1 - 5, 271, IO_ColNr.Black, IO_FontNr.SmallerHeader)
                                    caption = ml.ToString & "/" & (ml + i).ToString
                                    IO_AddTextCenter(caption, x1, y1 + 20, 271, IO_ColNr.Black, IO_FontNr.Regular)

                                    y1 += 56
                                ElseIf ButtonTabNr - 1 = j Then
                                    is_selected_empty = True
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next


        eventid_selectmodeltype = CheckGetEventByLib("SE_Present", 519, 0, 0)
        Dim q1 As Integer
        Dim q2 As Integer
        Dim q3 As Integer
        Dim q4 As Integer
        ' The four per-level quality settings come from the unit's historical vars 42 to 45. In
        ' SHQ mode they are all 0, so no quality level is blocked.
        If ButtonUnitNr > -1 Then
            q1 = game.Data.HistoricalUnitObj(game.Data.UnitObj(ButtonUnitNr).Historical).GiveHisVarValue(42)
            q2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(ButtonUnitNr).Historical).GiveHisVarValue(43)
            q3 = game.Data.HistoricalUnitObj(game.Data.UnitObj(ButtonUnitNr).Historical).GiveHisVarValue(44)
            q4 = game.Data.HistoricalUnitObj(game.Data.UnitObj(ButtonUnitNr).Historical).GiveHisVarValue(45)
        Else
            q1 = 0
            q2 = 0
            q3 = 0
            q4 = 0
        End If

        ' From here on, BaseSFType holds the selected reinforcement type index, which is the tab
        ' number minus 1.
        If ButtonTabNr > 0 Then
            BaseSFType = ButtonTabNr - 1
            x1 = 340
            y1 = 70
            ' The table height starts at 450 and loses 20 for each quality line printed in unit
            ' mode, plus 20 for the closing summary line.
            Dim tableheight As Integer = 450
            caption = game.Data.ReinfName(BaseSFType) & " options"
            IO_AddText(caption, x1 - 2, y1, 700, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
            y1 += 30
            Dim YesMove2 As Boolean = False
            If ButtonSHQNr < 0 And ButtonUnitNr > -1 Then
                ' The unit's request weight for the selected type decides the message: below 1
                ' means full, otherwise the missing amount is scaled by ReinfRatio.
                If TempList.FindWeight(BaseSFType, -1, -1, -1, -1, -1) < 1 Then
                    caption = "Unit cannot take more of this type."
                    YesMove2 = True
                Else
                    b = TempList.FindWeight(BaseSFType, -1, -1, -1, -1, -1) * game.Data.ReinfRatio(BaseSFType)
                    caption = "Unit needs " & b.ToString & " more of this type to be at optimal strength."
                End If
                ' The no-logistics warning appears only when a route was needed and fewer than 1
                ' point was found.
                If YesMove And movePoints < 1 Then
                    YesMove2 = True
                    caption = caption & vbCrLf & "There are no Logistical Points available to provide transfer from SHQ to the Unit."
                Else
                    If YesMove Then
                        caption = caption & vbCrLf & "You have " & movePoints.ToString & " Logistical Points available between SHQ and Unit."
                    End If
                End If
                If transfer_data > 0 Then
                    caption = caption & " Air Bridge involved and maximum Trooptype transfer Size is " & transfer_data.ToString & "."
                End If
                If damage_perc > 0 Then
                    caption = caption & " " & damage_perc.ToString & "% of Damage to any transfer is to be expected."
                End If
                y1 += IO_AddTextAndReturnHeight(caption, x1, y1, 525 + 225, IO_ColNr.Black, IO_FontNr.Regular)
                ' The best-size flag is offered only when an air bridge limits the transfer and
                ' air is enabled. Toggling it sends AIRBRIDGE_MODE through the return event and
                ' redraws the popup.
                If transfer_data > 0 And game.EventRelatedObj.Helper_AirEnabled() Then
                    d = 0
                    If airbridge_mode = 1 Then d = 1
                    IO_AddFlag(900, 85, "If flagged we are using the Air Bridge(s) that support transporting the highest Size of Trooptypes.", "AIRBRIDGE_MODE", 1, 0, d, 1, eventid_returnresult)
                    IO_AddText("Best Size connect", 940, 85, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If

                caption = ""
                ' A value of 1 or 10 for a level each adds one caption line. Any value above 0
                ' disables that level's rows further down.
                If q1 = 1 Then
                    caption = caption & "Unit only tolerates Low Quality." & vbCrLf
                    tableheight -= 20
                End If
                If q1 = 10 Then
                    caption = caption & "Unit disallows Low Quality." & vbCrLf
                    tableheight -= 20
                End If
                If q2 = 1 Then
                    caption = caption & "Unit only tolerates Medium Quality." & vbCrLf
                    tableheight -= 20
                End If
                If q2 = 10 Then
                    caption = caption & "Unit disallows Medium Quality." & vbCrLf
                    tableheight -= 20
                End If
                If q3 = 1 Then
                    caption = caption & "Unit only tolerates High Quality." & vbCrLf
                    tableheight -= 20
                End If
                If q3 = 10 Then
                    caption = caption & "Unit disallows High Quality." & vbCrLf
                    tableheight -= 20
                End If
                If q4 = 1 Then
                    caption = caption & "Unit only tolerates Elite Quality." & vbCrLf
                    tableheight -= 20
                End If
                If q4 = 10 Then
                    caption = caption & "Unit disallows Elite Quality." & vbCrLf
                    tableheight -= 20
                End If
                If caption = "" Then
                    caption = "Unit allows all Quality Levels."
                Else
                    caption = caption & "Unit allows the other Quality Levels."
                End If
                tableheight -= 20
                y1 += IO_AddTextAndReturnHeight(caption, x1, y1, 525 + 225, IO_ColNr.Black, IO_FontNr.Regular)
            End If

            y1 += 10

            ' The shared SE_IO table list is cleared and rebuilt on every draw, so rows from the
            ' previous draw never carry over.
            Dim tab1 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
            With game.Data.StringListObj(tab1)
                .Clear()
                .AddCol(0, "model".ToUpper)
                .AddCol(1, "name".ToUpper)
                .AddCol(2, "quality lvl".ToUpper)
                .AddCol(3, "prod cost".ToUpper)
                .AddCol(4, "weight".ToUpper)
                .ColValueType(0) = NewEnums.LibVarValueType.YesNo
                .ColValueType(1) = NewEnums.LibVarValueType.Text
                .ColValueType(2) = NewEnums.LibVarValueType.Text
                .ColValueType(3) = NewEnums.LibVarValueType.YesNo
                .ColValueType(4) = NewEnums.LibVarValueType.Number

                .ColWidth(0) = 100
                .ColWidth(1) = 200
                .ColWidth(2) = 110
                .ColWidth(3) = 270
                .ColWidth(4) = 70
            End With

            ' Same rule and slot matching as the tab pass, but for the selected type only. Slots
            ' whose quality lookup, made with the model id and regime, returns 1 are also left
            ' out.
            Dim QTempList As SimpleList = New SimpleList()
            For row = 0 To game.Data.StringListObj(stringid_rules).Length
                c = CInt(Val(game.Data.StringListObj(stringid_rules).Data(row, 0)))
                d = CInt(Val(game.Data.StringListObj(stringid_rules).Data(row, 9)))
                caption = game.Data.StringListObj(stringid_rules).Data(row, 1)
                If BaseSFType = d Or (c >= 101 And c <= 129) Then
                    For col = 0 To game.Data.StringListObj(stringid_slots1).Length
                        LibX = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 0)))
                        a = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 1)))
                        b = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 2)))
                        e = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 4)))
                        weight1 = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 5)))
                        DataX = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 9)))
                        PIC = CInt(Val(game.Data.StringListObj(stringid_rptypes).GetData2(0, weight1, 1, regime, 2)))
                        If weight1 > 0 And a = c And b = regime And PIC <> 1 Then
                            SFTypeNr = game.HandyFunctionsObj.GetSFTypeByID(weight1)
                            If game.Data.SFTypeObj(SFTypeNr).Theater < 2 Or game.Data.SFTypeObj(SFTypeNr).ReinforcementType = BaseSFType Then
                                QTempList.Add(col, e, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                End If
            Next
            ' The slot's column 4 value is stored as each entry's weight before SimpleList's Sort
            ' orders the rows.
            QTempList.Sort()
            If QTempList.Counter > -1 Then
                For t = 0 To QTempList.Counter
                    col = QTempList.Id(t)
                    LibX = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 0)))
                    a = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 1)))
                    b = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 2)))
                    e = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 4)))
                    weight1 = CInt(Val(game.Data.StringListObj(stringid_slots1).Data(col, 5)))
                    PIC = CInt(Val(game.Data.StringListObj(stringid_rptypes).GetData2(0, weight1, 1, regime, 2)))
                    ' The quality value turns into a label. Any value outside 1..5 shows as None
                    ' and is not blocked.
                    txt2 = "None"
                    YesMove2 = False
                    If PIC = 1 Then txt2 = "Obsolete"
                    If PIC = 2 Then txt2 = "Low"
                    If PIC = 3 Then txt2 = "Medium"
                    If PIC = 4 Then txt2 = "High"
                    If PIC = 5 Then txt2 = "Elite"
                    ' A row is blocked when its level is obsolete or when the unit's setting for
                    ' that level is above 0.
                    If PIC = 1 Then YesMove2 = True
                    If PIC = 2 And q1 > 0 Then YesMove2 = True
                    If PIC = 3 And q2 > 0 Then YesMove2 = True
                    If PIC = 4 And q3 > 0 Then YesMove2 = True
                    If PIC = 5 And q4 > 0 Then YesMove2 = True

                    modelname = game.Data.StringListObj(stringid_slots1).Data(col, 3)

                    SFTypeNr = game.HandyFunctionsObj.GetSFTypeByID(weight1)
                    ' Production cost parts come from SFType vars 61 to 67, each stored under its
                    ' own id, with that id also placed in data5 so SortOnData5 fixes the display
                    ' order.
                    b1 = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(61)
                    b2 = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(62)
                    b3 = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(63)
                    b4 = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(64)
                    b5 = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(65)
                    b6 = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(66)
                    b7 = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(67)

                    Dim TempList2 As SimpleList = New SimpleList()
                    TempList2.AddWeight(9, b1, 0, 0, 0, 0, 9, True, False, False)
                    TempList2.AddWeight(2, b2, 0, 0, 0, 0, 2, True, False, False)
                    TempList2.AddWeight(8, b3, 0, 0, 0, 0, 8, True, False, False)
                    TempList2.AddWeight(13, b4, 0, 0, 0, 0, 13, True, False, False)
                    TempList2.AddWeight(14, b5, 0, 0, 0, 0, 14, True, False, False)
                    TempList2.AddWeight(4, b6, 0, 0, 0, 0, 4, True, False, False)
                    TempList2.AddWeight(3, b7, 0, 0, 0, 0, 3, True, False, False)

                    ' The extra cost items from vars 45/52, 47/53 and 50/54 are added only when
                    ' the supplying SHQ differs from the clicked one, as in unit mode. Each is
                    ' added only when its amount is above 0.
                    If SHQUnitID <> ButtonSHQNr Then
                        extratype = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(45)
                        i = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(52)
                        If i > 0 Then TempList2.Add(extratype, i, 0, 0, 0, 0, extratype, True, False)
                        extratype = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(47)
                        i = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(53)
                        If i > 0 Then TempList2.Add(extratype, i, 0, 0, 0, 0, extratype, True, False)
                        extratype = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(50)
                        i = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(54)
                        If i > 0 Then TempList2.Add(extratype, i, 0, 0, 0, 0, extratype, True, False)
                    End If
                    TempList2.SortOnData5()

                    ' The cost cell is "5" followed by one "#picture#amount" pair per non-zero
                    ' part. Amounts for id 9 are multiplied by 100. A part with picture 12 and
                    ' amount 3 appends "#12#3".
                    txt = "5"
                    For t2 = 0 To TempList2.Counter
                        PIC = game.Data.EventPicNr(game.EventRelatedObj.GetEventPicSlotFor(TempList2.Id(t2), "", ""))
                        e = TempList2.Weight(t2)
                        If TempList2.Id(t2) = 9 Then e *= 100
                        If e > 0 Then txt = txt & "#" & PIC.ToString & "#" & e.ToString
                    Next

                    PIC = game.Data.SFTypeObj(SFTypeNr).SymbolSpriteID
                    With game.Data.StringListObj(tab1)
                        ' The row is appended first, so .Length then points at the new row for the
                        ' cell settings that follow.
                        .AddRowWithData("", modelname, txt2, txt, game.Data.SFTypeObj(SFTypeNr).Weight2.ToString)
                        .TempBmp(.Length, 0) = PIC
                        ' The model cell carries a comma list of model id, 0, BaseRegime and the
                        ' current turn.
                        .Data(.Length, 0) = weight1.ToString & ",0," & BaseRegime.ToString & "," & game.Data.Turn.ToString
                        .TempBmp(.Length, 0) = 1000001
                        If Not YesMove2 Then
                            ' Each TempDesc entry is the tooltip, then the event id, key and
                            ' value, all separated by '#'. The model column opens model details
                            ' through MODELID, and the other columns send CHOICE with the slot's
                            ' column 0 value to the select-model event.
                            .TempDesc(.Length, 0) = "Click for more information on this Model#" & eventid_modelsort.ToString & "#MODELID#" & LibX.ToString
                            .TempDesc(.Length, 1) = "Click to produce this Model#" & eventid_selectmodeltype.ToString & "#CHOICE#" & LibX.ToString
                            .TempDesc(.Length, 2) = "Click to produce this Model#" & eventid_selectmodeltype.ToString & "#CHOICE#" & LibX.ToString
                            .TempDesc(.Length, 3) = "Click to produce this Model#" & eventid_selectmodeltype.ToString & "#CHOICE#" & LibX.ToString
                            .TempDesc(.Length, 4) = "Click to produce this Model#" & eventid_selectmodeltype.ToString & "#CHOICE#" & LibX.ToString
                        Else
                            ' Blocked rows get only a plain tooltip with no event, so clicking
                            ' them does nothing.
                            .TempDesc(.Length, 0) = "You cannot produce this for selected Unit"
                            .TempDesc(.Length, 1) = "You cannot produce this for selected Unit"
                            .TempDesc(.Length, 2) = "You cannot produce this for selected Unit"
                            .TempDesc(.Length, 3) = "You cannot produce this for selected Unit"
                            .TempDesc(.Length, 4) = "You cannot produce this for selected Unit"
                        End If
                    End With
                Next
                ' The table is added only when at least one row exists, and y1 moves below it so
                ' the Cancel button sits underneath.
                IO_AddTable(tab1, x1, y1, 750, tableheight, 40)
                y1 += tableheight + 30
            End If
        End If

        eventid_click_produce = CheckGetEventByLib("SE_Present", 518, 0, 0)
        ' Cancel sends CHOICE = 0 through the same produce event. With no table or tab selected,
        ' it is placed at whatever x1 and y1 the tab pass left.
        IO_AddButton("Cancel", x1, y1, 120, "CHOICE", 0, 0, "Abort recruitment", eventid_click_produce, 0)

    End Sub


End Class
