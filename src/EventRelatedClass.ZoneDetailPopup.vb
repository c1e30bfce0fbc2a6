' Runs the zone detail popup in two phases: it first applies any action asked for by the previous
' click, then clears the output and redraws the popup for the zone held in the ZONE key. The
' buttons drawn here carry the same key names that are read back at the top (TAB, SHQ, CLOSE,
' OPER, MOTBALL, CANCEL, NATIONALIZE). The zone id is written back with IO_AddHidden, so each
' click re-enters this method with the zone and the key of the pressed button. Asset actions work
' on SlId_Treaty rows found by their column 9 id and then force tab 4, so the changed asset list
' is shown. The tab value picks the body: 1 key note, 4 and 41 to 44 the detail subtabs, 5 the SHQ
' choice, and 99 stops right after clearing.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

    Sub Hardcoded_Gui_Zone_Detail_Popup(ByVal feedback As Integer)
        Dim sVar As String = "SE_Data"
        ' Each list number is resolved through CheckStringlistID for the SE_Data library and then
        ' turned into an index into game.Data.StringListObj; all later reads use these indexes.
        Dim SlId_LOC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 123, 0, 0))
        Dim SlId_LocData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 160, 0, 0))
        Dim SlId_Treaty As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 148, 0, 0))
        Dim SlId_ActEff As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 144, 0, 0))
        Dim SlId_RES As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 149, 0, 0))
        Dim SlId_AssetPres As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 166, 0, 0))
        Dim SlId_Transact As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 241, 0, 0))
        Dim SlId_PrivBuildResTemp As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 150, 0, 0))
        Dim SlId_Non_Char As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 196, 0, 0))
        Dim SlId_SEffA_Leg_Elec As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 204, 0, 0))
        Dim SlId_Regimes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sVar, 210, 0, 0))
        Dim SlId_CRes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))
        ' CLang stays a raw id, not a list index, because it is only passed to CheckKey; the
        ' layout code takes its key H value as the height of the text just drawn.
        Dim CLang As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim CGui As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim i As Integer
        Dim i2 As Integer
        ' Val returns 0 when the ZONE key is empty, so zId is 0 when no zone was passed; the owner
        ' lookup before drawing only runs for zId above 0.
        Dim zId As Integer = Val(CheckUDSKey("ZONE", "", 0, 0))
        ' Zone row columns used here: 1 and 2 go into lhex and whex, 6 is the location id, 7 the
        ' zone name and 8 the owning regime id.
        Dim lhex As Integer = game.Data.StringListObj(SlId_LOC).GetData(0, zId, 1)
        Dim whex As Integer = game.Data.StringListObj(SlId_LOC).GetData(0, zId, 2)
        Dim lLocId As Integer = Val(game.Data.StringListObj(SlId_LOC).GetData(0, zId, 6))
        Dim zName As String = game.Data.StringListObj(SlId_LOC).GetData(0, zId, 7)
        Dim regid As Integer = Val(game.Data.StringListObj(SlId_LOC).GetData(0, zId, 8))
        ' zRegimeSlot is only used when it is above -1, in the owner lookup before drawing.
        Dim zRegimeSlot As Integer = CheckRegimeSlot(regid, 0, 0, 0)

        Dim lLoc As Integer = -1
        ' lLoc stays -1 when the zone has no location id. The steps that touch LocObj (HQ, items,
        ' logs, requests) either check lLoc > -1 first or run only on data gathered under that
        ' check.
        If lLocId > 0 Then lLoc = game.HandyFunctionsObj.GetLocationByID(lLocId)
        Dim lHQ As Integer = -1
        If lLoc > -1 Then
            lHQ = game.Data.LocObj(lLoc).HQ
        End If
        ' rid is the id of the regime whose turn it is. It pays for nationalizing, and its credits
        ' decide the nationalize button text, even when the zone belongs to another regime
        ' (regid).
        Dim rid As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim rcred As Integer

        ' rGovTab is the fallback character when none is found for this zone; ipChar is looked up
        ' again before drawing, using the zone's own regime.
        Dim rGovTab As Integer = Helper_GetCharacterId(rid, 8, 0, 0, -1)
        Dim ipChar As Integer = Helper_GetCharacterId(rid, 10, zId, 0, -1)
        If ipChar < 1 Then ipChar = rGovTab

        zName = game.Data.StringListObj(SlId_LOC).GetData(0, zId, 7)
        ' Credits come from the regime row's credits entry. This local copy is lowered by a
        ' nationalization and written back, and tab 4 compares it against nationalize costs.
        rcred = Val(game.Data.StringListObj(SlId_Regimes).GetData2(0, rid, 1, "credits", 2))


        Dim sMsg As String = ""

        Dim cText As IO_ColNr = IO_ColNr.White

        Dim CPGui As Integer = game.Data.FindEventPic("", 1, "SE_Present")
        ' tab decides which body is drawn; the asset actions below can force it to 4.
        Dim tab As Integer = Val(CheckUDSKey("TAB", "", 0, 0))
        Dim sl As Integer


        Dim HQID As Integer
        Dim CloseID As Integer
        Dim SetMOTBALL As Integer
        Dim SetOPER As Integer
        Dim CancelID As Integer
        Dim NationalizeID As Integer

        ' The action keys are applied in a fixed order below: close, mothball, operate, SHQ,
        ' nationalize, cancel; a value of 0 means that action was not asked for.
        HQID = Val(CheckUDSKey("SHQ", "", 0, 0))
        CloseID = Val(CheckUDSKey("CLOSE", "", 0, 0))
        SetOPER = Val(CheckUDSKey("OPER", "", 0, 0))
        SetMOTBALL = Val(CheckUDSKey("MOTBALL", "", 0, 0))
        CancelID = Val(CheckUDSKey("CANCEL", "", 0, 0))
        NationalizeID = Val(CheckUDSKey("NATIONALIZE", "", 0, 0))

        ' Column 5 of the treaty row holds the asset status: -2 after CLOSE, -1 after MOTBALL, and
        ' for OPER the value from column 11 of the asset type row. Tab 4 reads it back to mark the
        ' PROD, MOTBALL and CLOSE buttons.
        If CloseID > 0 Then
            game.Data.StringListObj(SlId_Treaty).SetData(9, CloseID, 5, -2, False)
            tab = 4
        End If
        If SetMOTBALL > 0 Then
            game.Data.StringListObj(SlId_Treaty).SetData(9, SetMOTBALL, 5, -1, False)
            tab = 4
        End If
        If SetOPER > 0 Then
            Dim eln As Integer
            ' Column 1 of the treaty row is the asset type id, which keys the SlId_ActEff row that
            ' holds the operational value.
            eln = Val(game.Data.StringListObj(SlId_Treaty).GetData(9, SetOPER, 1))
            Dim actid As Integer
            actid = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, eln, 11))
            game.Data.StringListObj(SlId_Treaty).SetData(9, SetOPER, 5, actid, False)
            tab = 4
        End If
        ' The SHQ is only stored when the zone has a location; the name shown comes from the unit
        ' at index HQID.
        If HQID > 0 And lLoc > -1 Then
            game.Data.LocObj(lLoc).HQ = HQID
            sMsg &= "Assigned zone to SHQ: " & game.Data.UnitObj(HQID).Name
        End If
        ' Nationalizing replaces the asset type (treaty column 1) with the type found in column 25
        ' of its current type row. The cost is read with the old type id eln, taken before the
        ' change, which matches the figure tab 4 showed on the button.
        If NationalizeID > 0 Then
            Dim eln As Integer
            eln = Val(game.Data.StringListObj(SlId_Treaty).GetData(9, NationalizeID, 1))
            Dim actid As Integer = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, eln, 25))
            game.Data.StringListObj(SlId_Treaty).SetData(9, NationalizeID, 1, actid, False)
            ' The base cost is the credits amount for the asset type in SlId_PrivBuildResTemp, and
            ' laws 302 and 304 each double it, so a base of 100 becomes 400 with both. The regime
            ' pays the full cost and half goes to the zone population: 400 paid, 200 added.
            Dim InvestCosts As Integer = Val(game.Data.StringListObj(SlId_PrivBuildResTemp).GetData3(0, eln, 1, 3, 2, "credits", 3))
            If game.EventRelatedObj.Helper_HasLaw(302, rid) Then InvestCosts = InvestCosts * 2
            If game.EventRelatedObj.Helper_HasLaw(304, rid) Then InvestCosts = InvestCosts * 2
            rcred -= InvestCosts
            ' Assigning the Double quotient to an Integer rounds half to even, so an odd cost such
            ' as 201 gives 100 to the population.
            InvestCosts = InvestCosts / 2
            game.Data.StringListObj(SlId_Regimes).SetData2(0, rid, 1, "credits", 2, rcred, False)

            ' popCredits and popHapiness are entries kept under the zone id in SlId_LocData; both
            ' are written back after the change.
            Dim cred As Integer = Val(game.Data.StringListObj(SlId_LocData).GetData2(0, zId, 1, "popCredits", 2))
            cred += InvestCosts
            Dim hap As Integer = Val(game.Data.StringListObj(SlId_LocData).GetData2(0, zId, 1, "popHapiness", 2))
            Dim changeHap As Integer
            Dim oldHap As Integer
            changeHap = hap
            oldHap = changeHap
            ' Happiness is cut to 80 percent and rounded to an integer: 53 becomes 42 (42.4), so
            ' dif reports a drop of 11 points.
            changeHap = changeHap * 0.8
            Dim dif As Integer = oldHap - changeHap
            game.Data.StringListObj(SlId_LocData).SetData2(0, zId, 1, "popCredits", 2, cred, True)
            game.Data.StringListObj(SlId_LocData).SetData2(0, zId, 1, "popHapiness", 2, changeHap, True)
            sMsg &= "Asset was nationalized. Population happiness dropped with " & dif.ToString & " points."
        End If


        If CancelID > 0 Then
            ' Treaty row fields for the canceled asset are column 1 for the type, 7 for the steps
            ' already gotten, and 3 and 4 for the values passed to Helper_SetLocationTypeForHex.
            ' They are all read before the row is removed below.
            Dim eln As Integer = Val(game.Data.StringListObj(SlId_Treaty).GetData(9, CancelID, 1))
            Dim stepgotten As Integer = Val(game.Data.StringListObj(SlId_Treaty).GetData(9, CancelID, 7))
            Dim assetObj As Integer = Val(game.Data.StringListObj(SlId_Treaty).GetData(9, CancelID, 3))
            Dim assetObjHex As Integer = Val(game.Data.StringListObj(SlId_Treaty).GetData(9, CancelID, 4))
            Dim lBuildSteps As Integer = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, eln, 13))
            Dim Perc As Integer
            Dim amount As Integer
            Dim rowId As Integer
            Dim list As New SimpleList
            'percentage of the used items given back
            Perc = Int((100 * (lBuildSteps - stepgotten)) / lBuildSteps)
            ' Perc is the share of build steps not yet gotten, halved with round-half-to-even on
            ' assignment. With 4 steps and 1 gotten it is 75, then 38 (37.5 rounds to the even
            ' 38).
            Perc = Perc / 2
            If lLoc > -1 Then
                ' Only rows of the BuildItems type for this asset type are refunded: column 2 is
                ' the item id and column 3 its amount, scaled by Perc. So 10 items at 38 percent
                ' return 4 (3.8 rounded), and amounts that round to 0 are dropped.
                For i = 0 To game.Data.StringListObj(SlId_PrivBuildResTemp).Length
                    rowId = Val(game.Data.StringListObj(SlId_PrivBuildResTemp).Data(i, 0))
                    If rowId = eln Then
                        i2 = Val(game.Data.StringListObj(SlId_PrivBuildResTemp).Data(i, 1))
                        If i2 = PrivBuildResTempType.BuildItems Then
                            sl = Val(game.Data.StringListObj(SlId_PrivBuildResTemp).Data(i, 2))
                            amount = Val(game.Data.StringListObj(SlId_PrivBuildResTemp).Data(i, 3))
                            amount = (amount * Perc) / 100
                            If amount > 0 Then
                                list.AddWeight(sl, amount, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    End If
                Next i
            End If
            sMsg &= "Construction was canceled. "
            ' Counter is -1 for an empty list, so nothing is reported or returned when no item
            ' survived the scaling or the zone has no location.
            If list.Counter > -1 Then
                Dim sbVal As String
                For i = 0 To list.Counter
                    If i = 0 Then sMsg &= ("Recuperated: ")
                    If i > 0 Then sMsg &= (", ")

                    sbVal = game.Data.StringListObj(SlId_RES).GetData(0, list.Id(i), 1)
                    sMsg &= (list.Weight(i).ToString) & "x " & sbVal

                    ' Each refunded item goes into the location's stock. lLoc is above -1 here
                    ' because the list is only filled under that check.
                    game.Data.LocObj(lLoc).items.list.AddWeight(list.Id(i), list.Weight(i), 0, 0, 0, 0, 0, True, False, False)
                Next i

            End If
            ' amount is reused to hold the index of the treaty row with this id, which is then
            ' removed.
            amount = game.Data.StringListObj(SlId_Treaty).FindRow(9, CancelID)
            game.Data.StringListObj(SlId_Treaty).RemoveRow(amount)
            Helper_SetLocationTypeForHex(assetObj, assetObjHex, assetObj, assetObjHex)

            tab = 4
        End If


        ' A missing or non-positive tab shows the key note.
        If tab < 1 Then tab = 1
        ' The key-note character is looked up again for the regime owning the zone, replacing the
        ' turn regime's choice. This happens only when both the zone and its regime slot were
        ' found.
        If zId > 0 And zRegimeSlot > -1 Then
            ipChar = Helper_GetCharacterId(game.Data.RegimeObj(zRegimeSlot).id, 10, zId, 0, -1) 'GetLocalLegislative
        End If
        ' The output is cleared before the tab 99 exit, so the Exit button leaves nothing drawn.
        IO_AddClear()
        Dim zFirstn As String = game.Data.StringListObj(SlId_Non_Char).GetData(0, ipChar, 2)
        Dim zLastn As String = game.Data.StringListObj(SlId_Non_Char).GetData(0, ipChar, 3)
        Dim gTitle As String = game.Data.StringListObj(SlId_Non_Char).GetData(0, ipChar, 4)
        Dim jTitle As String = Helper_GetCharacterJobTitle(ipChar, False, False)
        Dim lLine As String = zLastn & " " & gTitle

        If tab = 99 Then
            Exit Sub
        End If

        Dim enhId As Integer
        Const ButtonWidth As Integer = 200
        ' Writing the zone id back as a hidden ZONE value keeps the same zone for the next click.
        IO_AddHidden("ZONE", zId)

        Dim x As Integer = 50
        Dim y As Integer = 50

        ' The zone name is drawn 70 pixels above the starting y, at -20. y then moves 40 down for
        ' the optional message and the buttons.
        IO_AddText(zName, x, y - 70, 800, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        y += 40
        ' The outcome of an action (SHQ assignment, nationalization, cancellation) is shown under
        ' the title, and y grows by its height.
        If sMsg.Length > 1 Then
            y += IO_AddTextAndReturnHeight(sMsg, x, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
            y += 10
        End If

        ' CPGui, the picture used for every button below, is fetched from the SE_Present library
        ' here.
        CPGui = CheckGetEventByLib("SE_Present", 108, 0, 0)




        ' enhId 1 marks the button of the tab being shown.
        If tab = 1 Then
            enhId = 1
        Else
            enhId = 0
        End If
        IO_AddButton("KEY NOTE", x, y, ButtonWidth, "TAB", 1, enhId, "Click to see the governours key note report.", CPGui, 0)


        ' The DETAILS subtab row is only drawn for tabs 4 and 41 to 44. Its 150-wide buttons with
        ' 10-pixel gaps start at x 50, 210, 370, 530 and 690.
        If tab = 4 Or (tab > 40 And tab < 45) Then
            enhId = 1
        Else
            enhId = 0
        End If
        IO_AddButton("DETAILS", x + ButtonWidth + 10, y, ButtonWidth, "TAB", 4, enhId, "Click to inspect more detailed reports on this zone.", CPGui, 0)
        If tab = 4 Or (tab > 40 And tab < 45) Then
            Dim tabSelected As Integer
            If tab = 4 Then tabSelected = 1 Else tabSelected = 0
            IO_AddButton("ASSETS", x, y + 50, 150, "TAB", 4, tabSelected, "Click to view assets in detail", CPGui, 0)
            If tab = 41 Then tabSelected = 1 Else tabSelected = 0
            IO_AddButton("PRODUCE", x + 150 + 10, y + 50, 150, "TAB", 41, tabSelected, "Click to view assets in detail", CPGui, 0)
            If tab = 42 Then tabSelected = 1 Else tabSelected = 0
            IO_AddButton("CONSUME", x + 150 + 150 + 10 * 2, y + 50, 150, "TAB", 42, tabSelected, "Click to view assets in detail", CPGui, 0)
            If tab = 43 Then tabSelected = 1 Else tabSelected = 0
            IO_AddButton("ITEMS", x + 150 + 150 + 150 + 10 * 3, y + 50, 150, "TAB", 43, tabSelected, "Click to view assets in detail", CPGui, 0)
            If tab = 44 Then tabSelected = 1 Else tabSelected = 0
            IO_AddButton("CURRENT", x + 150 + 150 + 150 + 150 + 10 * 4, y + 50, 150, "TAB", 44, tabSelected, "Click to view assets in detail", CPGui, 0)
        End If
        If tab = 5 Then
            enhId = 1
        Else
            enhId = 0
        End If
        ' With x at 50, the top row places KEY NOTE at 50, DETAILS at 260, CHANGE SHQ at 470 and
        ' Exit at 680; Exit sets TAB to 99.
        IO_AddButton("CHANGE SHQ", x + 420, y, ButtonWidth, "TAB", 5, enhId, "Click to select another SHQ for the zone.", CPGui, 0)
        IO_AddButton("Exit", x + 630, y, 150, "TAB", 99, 0, "Click to close zone detail popup", CPGui, 0)


        y += 50
        ' The extra 50 pixels make room for the subtab row.
        If tab = 4 Or (tab > 40 And tab < 45) Then y += 50

        If tab = 1 Then

            ' Each key-note entry holds its text in Id, its style in Weight (1 a heading with 8
            ' pixels of padding, 2 small text) and its x offset in Data1. Entries with other
            ' weights are not drawn but still update the offset tracking.
            Dim weightList As SimpleStringList = Helper_Get_Zone_Key_Note(zId, -1)
            Dim weight As Integer
            Dim sbVal As String
            Dim x2 As Integer
            Dim y2 As Integer
            Dim lineH As Integer
            x2 = 0
            y2 = 0
            lineH = 0
            For i = 0 To weightList.Counter
                weight = weightList.Weight(i)
                sbVal = weightList.Id(i)
                ' An entry whose offset is not greater than the previous one starts a new line,
                ' moving y by the last drawn height; a larger offset stays on the same line as a
                ' further column. Offsets 0, 200, 0 put the first two side by side and the third
                ' below them.
                y2 = x2
                x2 = weightList.Data1(i)
                If x2 <= y2 Then y += lineH
                If weightList.Weight(i) = 1 Then
                    y += 8
                    lineH = IO_AddTextAndReturnHeight(sbVal, x + x2, y, 750, IO_ColNr.Black, IO_FontNr.Regular)
                    ' The 8 pixels after a heading are added to its height, so the padding is kept
                    ' when the next line moves y.
                    lineH += 8
                ElseIf weightList.Weight(i) = 2 Then
                    lineH = IO_AddTextAndReturnHeight(sbVal, x + x2, y, 750, IO_ColNr.Black, IO_FontNr.Small)
                End If
            Next i

        ElseIf tab = 5 Then
            Dim weightList As New SimpleList
            Dim sbVal As String
            Dim ID As Integer
            Dim weight As Integer
            Dim potCommUnit As New SimpleList
            Dim commId As Integer
            Dim curHQ As Integer

            If lLoc > -1 Then
                curHQ = game.Data.LocObj(lLoc).HQ
            End If
            ' Candidates are land HQ units of the current turn regime whose historical unit has
            ' GiveHisVarValue(1) of 0 or more and type SHQ. The list stores the unit index.
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(i).PreDef = -1 Then 'Land unit
                        If game.Data.UnitObj(i).IsHQ Then
                            ID = game.Data.UnitObj(i).Historical
                            If ID > -1 Then
                                weight = game.Data.HistoricalUnitObj(ID).GiveHisVarValue(1)
                                If weight > -1 Then
                                    'perhaps later add range and speed
                                    If game.Data.HistoricalUnitObj(ID).Type = tHistUnitType.SHQ Then
                                        potCommUnit.Add(i, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next i
            For i = weightList.Counter To 0 Step -1
                If weightList.Data1(i) < 1 Then weightList.RemoveNr(i)
            Next i

            For i = 0 To potCommUnit.Counter
                commId = potCommUnit.Id(i)

                sbVal = game.Data.UnitObj(commId).Name
                ' sMsg has already been drawn under the title, so it is reused as the tooltip of
                ' each SHQ button and reset for every unit.
                sMsg = ""
                enhId = 0
                If commId = curHQ Then
                    enhId = 1
                    sMsg = "Is already the HQ of the selected unit."
                End If
                ' SET HQ sends the unit index in the SHQ key, which the top of this method stores
                ' as the location's HQ; the current HQ is marked with enhId 1.
                IO_AddButton("SET HQ", x, y, 130, "SHQ", commId, enhId, sMsg, CPGui, 0)
                IO_AddText(sbVal, x + 140, y + 6, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                y += 45
            Next i
        ElseIf tab = 44 Then
            'here show current requested items

            Dim tempList As New SimpleList
            Dim sbVal As String
            Dim weight As Integer
            Dim lowestWeight As Integer

            ' Item lists are read only when the zone has a location. Stock is copied as weight, and
            ' the requests read just after the call below are added as Data1.
            If lLoc > -1 Then
                For i = 0 To game.Data.LocObj(lLoc).items.list.Counter
                    tempList.AddWeight(game.Data.LocObj(lLoc).items.list.Id(i), game.Data.LocObj(lLoc).items.list.Weight(i), 0, 0, 0, 0, 0, True, False, False)
                Next i
            End If
            ' This call fills the location's tempRequestItems, which is read right after, and only
            ' when the zone has a location.
            game.EventRelatedObj.Helper_MakeListForLocationRequests("SE_Data", zId, True, True, -1, False, False)
            If lLoc > -1 AndAlso game.Data.LocObj(lLoc).tempRequestItems.Counter > -1 Then
                For i = 0 To game.Data.LocObj(lLoc).tempRequestItems.Counter
                    tempList.AddData(game.Data.LocObj(lLoc).tempRequestItems.Id(i), 1, game.Data.LocObj(lLoc).tempRequestItems.Weight(i))
                Next i
            End If
            tempList.ReverseSort()
            If tempList.Counter > -1 Then
                IO_AddText("ITEM", x, y, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText("QUANTITY", x + 300, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText("PROBABLE NEXT REQUEST", x + 300 + 130, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                y += 20
                For i = 0 To tempList.Counter
                    sl = tempList.Id(i)
                    weight = tempList.Weight(i)
                    lowestWeight = tempList.Data1(i)
                    sbVal = game.Data.StringListObj(SlId_RES).GetData(0, sl, 1)

                    IO_AddText(sbVal, x, y, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText(weight.ToString, x + 300, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText(lowestWeight.ToString, x + 300 + 130, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    y += 20
                Next i
            End If

            y += 40
            ' After the item table, each SlId_LocData row for this zone is listed as key name
            ' (column 1) and value (column 2). This is the same store that holds popCredits and
            ' popHapiness.
            For i = 0 To game.Data.StringListObj(SlId_LocData).Length
                sl = Val(game.Data.StringListObj(SlId_LocData).Data(i, 0))
                If sl = zId Then
                    sbVal = game.Data.StringListObj(SlId_LocData).Data(i, 1)
                    weight = Val(game.Data.StringListObj(SlId_LocData).Data(i, 2))

                    IO_AddText(sbVal, x, y, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    IO_AddText(weight.ToString, x + 300 + 50, y, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    y += 15
                End If
            Next i

        ElseIf tab = 43 Then
            Dim list As SimpleList = New SimpleList
            Dim sbVal As String
            Dim weight As Integer
            Dim lowestWeight As Integer

            ' Log entries fill two columns keyed by the item id in LogData1. zoneExBudget amounts
            ' go to Weight, shown as REQUESTED, and Request_Item amounts go to Data1, shown as
            ' RECEIVED.
            If lLoc > -1 Then
                For i = 0 To game.Data.LocObj(lLoc).LogCounter
                    If game.Data.LocObj(lLoc).LogType(i) = LogType.GLT_zoneExBudget Then
                        list.AddWeight(game.Data.LocObj(lLoc).LogData1(i), game.Data.LocObj(lLoc).LogData3(i), 0, 0, 0, 0, 0, True, False, False)
                    ElseIf game.Data.LocObj(lLoc).LogType(i) = LogType.Request_Item Then
                        list.AddData(game.Data.LocObj(lLoc).LogData1(i), 1, game.Data.LocObj(lLoc).LogData3(i))
                    End If
                Next i
            End If
            list.ReverseSort()

            If list.Counter > -1 Then
                IO_AddText("ITEM", x, y, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText("REQUESTED", x + 300, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText("RECEIVED", x + 300 + 130, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                y += 20

                For i = 0 To list.Counter

                    sl = list.Id(i)
                    weight = list.Weight(i)
                    lowestWeight = list.Data1(i)
                    sbVal = game.Data.StringListObj(SlId_RES).GetData(0, sl, 1)

                    IO_AddText(sbVal, x, y, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText(weight.ToString, x + 300, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText(lowestWeight.ToString, x + 300 + 130, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    y += 20
                Next i
            End If
            y += 50
            ' A fresh list collects only Return_Item log amounts for the RETURNED table.
            list = New SimpleList
            If lLoc > -1 Then
                For i = 0 To game.Data.LocObj(lLoc).LogCounter
                    If game.Data.LocObj(lLoc).LogType(i) = LogType.Return_Item Then
                        list.AddWeight(game.Data.LocObj(lLoc).LogData1(i), game.Data.LocObj(lLoc).LogData3(i), 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next i
            End If
            list.ReverseSort()
            If list.Counter > -1 Then
                IO_AddText("ITEM", x, y, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText("RETURNED", x + 300, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                y += 20
                For i = 0 To list.Counter
                    sl = list.Id(i)
                    weight = list.Weight(i)
                    sbVal = game.Data.StringListObj(SlId_RES).GetData(0, sl, 1)

                    IO_AddText(sbVal, x, y, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText(weight.ToString, x + 300, y, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    y += 20
                Next i
            End If

        ElseIf tab = 41 Then
            Dim lineCount As Integer
            IO_AddText("The history of each assets production process of this round is presented in this report.", x, y, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 60


            lineCount = 0
            For i = 0 To game.Data.StringListObj(SlId_Treaty).Length
                If CInt(game.Data.StringListObj(SlId_Treaty).Data(i, 0)) = zId Then
                    lineCount += 1
                End If
            Next i
            Dim rows As Integer = 6
            Dim rowC As Integer = 0

            Dim nextLine As Integer = 0
            Dim maxHeight As Integer = 70
            Dim CPGui2 As Integer = game.Data.FindEventPic("", 0, "SE_Present")
            Dim assetObj As Integer
            Dim assetObjHex As Integer
            Dim assetObjId As Integer
            Dim assetObjName As String
            Dim assetObjPic As Integer
            Dim j As Integer
            Dim txt As String
            Dim xtra_X As Integer
            Dim xtra_Y As Integer
            Dim Msg As String
            Dim FirstRound As Integer
            FirstRound = -1
            ' Only assets whose column 9 id has rows in SlId_Transact are shown. FirstRound counts
            ' the shown ones, so even counts go in the left column (x 50) and odd counts in the
            ' right (x 450).
            For i = 0 To game.Data.StringListObj(SlId_Treaty).Length
                If CInt(game.Data.StringListObj(SlId_Treaty).Data(i, 0)) = zId Then
                    assetObjId = Val(game.Data.StringListObj(SlId_Treaty).Data(i, 9))
                    If game.Data.StringListObj(SlId_Transact).FindRow(0, assetObjId) > -1 Then
                        FirstRound += 1
                        If ((FirstRound + 2) Mod 2) = 0 Then
                            x = 50
                        Else
                            x = 50 + 400
                        End If
                        assetObjHex = Val(game.Data.StringListObj(SlId_Treaty).Data(i, 8))
                        assetObj = Val(game.Data.StringListObj(SlId_Treaty).Data(i, 1))
                        Msg = game.Data.StringListObj(SlId_Treaty).Data(i, 10)
                        assetObjName = game.Data.StringListObj(SlId_ActEff).GetData(0, assetObj, 1)
                        enhId = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, assetObj, 3))
                        assetObjPic = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, assetObj, 8))
                        ' '(c)' is added when column 8 is above 0, the same column that tab 4
                        ' reads as under construction.
                        If assetObjHex > 0 Then assetObjName &= "(c)"
                        IO_AddEventPic(x, y, 80, 80, assetObjPic)
                        ' When column 3 of the asset type is 1, a banner picture with the text
                        ' from treaty column 10 is drawn over the top of the asset picture.
                        If enhId = 1 Then
                            IO_AddEventPic(x, y, 80, 15, CPGui2)
                            IO_AddText(Msg, x, y + 2, 80, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                        End If
                        IO_AddText(assetObjName, x + 100 - 2, y - 7, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        xtra_X = x + 100
                        xtra_Y = y + 20
                        txt = ""
                        ' All transaction lines (column 2) for this asset's id are joined with
                        ' line breaks into one text block.
                        For j = 0 To game.Data.StringListObj(SlId_Transact).Length
                            If CInt(Val(game.Data.StringListObj(SlId_Transact).Data(j, 0))) = CInt(Val(game.Data.StringListObj(SlId_Treaty).Data(i, 9))) Then
                                If txt.Length > 0 Then txt &= vbNewLine
                                txt &= game.Data.StringListObj(SlId_Transact).Data(j, 2)
                            End If
                        Next j
                        If txt.Length > 0 Then
                            IO_AddTextAndReturnHeight(txt, xtra_X, xtra_Y, 250, IO_ColNr.Black, IO_FontNr.Small)
                            ' The CLang key H value after drawing is taken as the text height. The
                            ' taller of the two cards in a row sets maxHeight, which never drops
                            ' below 70.
                            If CInt(Val(CheckKey(CLang, "H", 1, 0))) > maxHeight Then
                                maxHeight = CInt(Val(CheckKey(CLang, "H", 1, 0)))
                            End If
                        End If
                        ' After each right-hand card, y moves down by the row height plus 30 and
                        ' maxHeight resets. A left card of 120 and a right one of 50 move y by
                        ' 150, and a final lone left card does not advance y.
                        If ((FirstRound + 2) Mod 2) > 0 Then
                            y += (maxHeight + 30)
                            maxHeight = 70
                        End If
                    End If
                End If
            Next i
        ElseIf tab = 42 Then
            ' Groups are printed in a fixed order: private economy, public economy, militia,
            ' foreign covert operations. Rows come from SlId_CRes for the zone's own regime
            ' (regid) and this zone, with the type in column 4.
            y -= 10
            Dim txt As String
            Dim x2 As Integer
            For x2 = 1 To 4
                Dim Added As Boolean = False
                For i = 0 To game.Data.StringListObj(SlId_CRes).Length
                    If CInt(game.Data.StringListObj(SlId_CRes).Data(i, 0)) = regid Then
                        If CInt(game.Data.StringListObj(SlId_CRes).Data(i, 1)) = zId Then
                            Dim add As Boolean = False
                            Dim logT As LogType = Val(game.Data.StringListObj(SlId_CRes).Data(i, 4))
                            If x2 = 1 And logT = LogType.PrivateEconomy Then add = True
                            If x2 = 2 And logT = LogType.PublicEconomy Then add = True
                            If x2 = 3 And logT = LogType.Militia Then add = True
                            If x2 = 4 And logT = LogType.EnemyCovertOps Then add = True
                            If add = True Then
                                ' A group heading is printed only before its first matching row,
                                ' so groups with no rows are left out. Each row's text (column 2)
                                ' follows, with y moved by the key H value.
                                If Added = False Then
                                    Added = True
                                    If x2 = 1 Then txt = "Private economy"
                                    If x2 = 2 Then txt = "Public economy"
                                    If x2 = 3 Then txt = "Militia"
                                    If x2 = 4 Then txt = "Foreign covert operations"

                                    y += 10
                                    IO_AddTextAndReturnHeight(txt, x, y, 900, IO_ColNr.Black, IO_FontNr.RegularBigger)
                                    y += CInt(Val(CheckKey(CLang, "H", 1, 0)))
                                    y += 5
                                End If
                                txt = game.Data.StringListObj(SlId_CRes).Data(i, 2)
                                IO_AddTextAndReturnHeight(txt, x, y, 900, IO_ColNr.Black, IO_FontNr.Regular)
                                y += CInt(Val(CheckKey(CLang, "H", 1, 0)))
                            End If
                        End If
                    End If
                Next i
            Next x2


        ElseIf tab = 4 Then
            IO_AddText("The projected production and consumption of the zones assets is presented in this report.", x, y, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 60
            Dim lineCount As Integer
            Dim int1 As Integer
            Dim amountLabel As String

            lineCount = 0
            For i = 0 To game.Data.StringListObj(SlId_Treaty).Length
                If CInt(game.Data.StringListObj(SlId_Treaty).Data(i, 0)) = zId Then
                    lineCount += 1
                End If
            Next i
            Dim rows As Integer = 6
            Dim rowC As Integer = 0

            Dim nextLine As Integer = 0
            Dim CPGui2 As Integer = game.Data.FindEventPic("", 0, "SE_Present")
            Dim underConstr As Integer
            Dim assetObj As Integer
            Dim assetObjName As String
            Dim assetObjPic As Integer
            Dim txt As String
            Dim xtra_X As Integer
            Dim xtra_Y As Integer
            Dim Msg As String
            Dim CanModify As Boolean = False
            Dim gType As Integer
            Dim spec As Integer
            Dim gType2 As Integer
            Dim FirstRound As Integer
            Dim isRegime As Integer
            FirstRound = -1

            ' Two passes draw the zone's assets: first those whose type column 5 equals 1, which
            ' get the asset action buttons, then those with 0, which can get a NATIONALIZE button.
            ' Assets with any other value are not shown, and FirstRound keeps counting across both
            ' passes, so the two-column layout continues unbroken.
            For isRegime = 1 To 0 Step -1
                For i = 0 To game.Data.StringListObj(SlId_Treaty).Length
                    If CInt(game.Data.StringListObj(SlId_Treaty).Data(i, 0)) = zId Then

                        underConstr = Val(game.Data.StringListObj(SlId_Treaty).Data(i, 8))
                        assetObj = Val(game.Data.StringListObj(SlId_Treaty).Data(i, 1))
                        gType2 = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, assetObj, 5))

                        spec = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, assetObj, 25))
                        If isRegime = gType2 Then
                            FirstRound += 1
                            If ((FirstRound + 2) Mod 2) = 0 Then
                                x = 50
                            Else
                                x = 50 + 400
                            End If
                            ' Cards from the first pass always have buttons, so their row gets the
                            ' extra 50 pixels.
                            If isRegime = 1 Then CanModify = True

                            Msg = game.Data.StringListObj(SlId_Treaty).Data(i, 10)
                            assetObjName = game.Data.StringListObj(SlId_ActEff).GetData(0, assetObj, 1)
                            enhId = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, assetObj, 3))
                            gType = Val(game.Data.StringListObj(SlId_Treaty).Data(i, 5))

                            assetObjPic = Val(game.Data.StringListObj(SlId_ActEff).GetData(0, assetObj, 8))
                            If underConstr > 0 Then assetObjName &= "(c)"
                            IO_AddEventPic(x, y, 80, 80, assetObjPic)
                            If enhId = 1 Then
                                IO_AddEventPic(x, y, 80, 15, CPGui2)
                                IO_AddText(Msg, x, y + 2, 128, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                            End If
                            IO_AddText(assetObjName, x + 100 - 2, y - 7, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                            ' ExecMakeAssetPresentation is called for treaty row i, and each
                            ' SlId_AssetPres row read right after is drawn as a 16-pixel line of
                            ' the card.
                            ExecMakeAssetPresentation(sVar, i, 0, zId, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)

                            xtra_X = x + 100
                            xtra_Y = y + 25 - 7

                            For i2 = 0 To game.Data.StringListObj(SlId_AssetPres).Length
                                txt = game.Data.StringListObj(SlId_AssetPres).Data(i2, 1)
                                ' Labels are cut to 20 characters. The amount shown is column 3 as
                                ' a negative figure when above 0, else column 4 with a plus sign
                                ' when above 0, else column 2 as it stands; columns 3, 4 and 2
                                ' holding 0, 5 and 7 show +5.
                                If txt.Length > 20 Then txt = Left(txt, 20)
                                IO_AddText(txt, xtra_X, xtra_Y + i2 * 16, 154, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                                int1 = Val(game.Data.StringListObj(SlId_AssetPres).Data(i2, 3))
                                If int1 > 0 Then
                                    amountLabel = "-" & int1.ToString
                                    IO_AddText(amountLabel, xtra_X + 160, xtra_Y + i2 * 16, 55, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                                Else
                                    int1 = Val(game.Data.StringListObj(SlId_AssetPres).Data(i2, 4))
                                    If int1 > 0 Then
                                        amountLabel = int1.ToString
                                        If int1 > 0 Then amountLabel = "+" & amountLabel
                                        IO_AddText(amountLabel, xtra_X + 160, xtra_Y + i2 * 16, 55, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                                    Else
                                        int1 = Val(game.Data.StringListObj(SlId_AssetPres).Data(i2, 2))
                                        amountLabel = int1.ToString
                                        IO_AddText(amountLabel, xtra_X + 160, xtra_Y + i2 * 16, 55, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                                    End If
                                End If
                            Next i2
                            ' Each action button passes the treaty column 9 id, the same key the
                            ' actions at the top use to find the row.
                            If isRegime = 1 Then
                                ' Column 8 equal to 1 gives only a cancel button. Otherwise PROD
                                ' is marked when status column 5 is 0 or more, MOTBALL when it is
                                ' -1 or below, and CLOSE when it is -2 or below.
                                If underConstr = 1 Then
                                    enhId = 0
                                    IO_AddButton("CANCEL CONSTR", x, y + 90, 220, "CANCEL", CInt(Val(game.Data.StringListObj(SlId_Treaty).Data(i, 9))), enhId, "Click to cancel the construction and recuperate some items used so far.", CPGui, 0)
                                Else
                                    enhId = 1
                                    If gType < 0 Then enhId = 0
                                    IO_AddButton("PROD", x, y + 90, 90, "OPER", CInt(Val(game.Data.StringListObj(SlId_Treaty).Data(i, 9))), enhId, "Click to set asset to operational status. Full production.", CPGui, 0)
                                    enhId = 1
                                    If gType > -1 Then enhId = 0
                                    IO_AddButton("MOTBALL", x + 90, y + 90, 130, "MOTBALL", CInt(Val(game.Data.StringListObj(SlId_Treaty).Data(i, 9))), enhId, "Click to assign minimal workers to this asset. No production, but the asset will stay in peak condition, ready to be put on operational status any moment.", CPGui, 0)
                                    enhId = 1
                                    If gType > -2 Then enhId = 0
                                    IO_AddButton("CLOSE", x + 220, y + 90, 110, "CLOSE", CInt(Val(game.Data.StringListObj(SlId_Treaty).Data(i, 9))), enhId, "Close down this assset. No production, zero maintenance. It will eventually break down completely in this mode.", CPGui, 0)
                                End If
                            Else
                                ' Assets with a column 25 target type can be nationalized, and the
                                ' cost is computed as in the nationalize action. When the cost
                                ' exceeds the turn regime's credits, the text says so and the
                                ' button gets enhId 1.
                                If spec > 0 Then
                                    txt = ""
                                    Dim list As New SimpleList
                                    Dim costs As Integer
                                    costs = Val(game.Data.StringListObj(SlId_PrivBuildResTemp).GetData3(0, assetObj, 1, 3, 2, "credits", 3))
                                    If game.EventRelatedObj.Helper_HasLaw(302, rid) Then costs = costs * 2
                                    If game.EventRelatedObj.Helper_HasLaw(304, rid) Then costs = costs * 2
                                    If costs > rcred Then
                                        txt = "You do not have the " & costs.ToString & " credits required to nationalize this asset. "
                                        enhId = 1
                                    Else
                                        txt = "Nationalizing this asset will cost you " & costs.ToString & " credits. "
                                        enhId = 0
                                    End If

                                    IO_AddButton("NATIONALIZE", x, y + 90, 180, "NATIONALIZE", CInt(Val(game.Data.StringListObj(SlId_Treaty).Data(i, 9))), enhId, txt, CPGui, 0)
                                    CanModify = True
                                End If
                            End If
                            ' Rows advance after each right-hand card by 100 pixels, plus 50 when
                            ' either card in the row had buttons.
                            If ((FirstRound + 2) Mod 2) > 0 Then
                                y += 100
                                If CanModify = True Then
                                    y += 50
                                End If
                                CanModify = False
                            End If
                        End If
                    End If
                Next i
            Next isRegime
        End If
        ' x is put back to 50 because the two-column tabs leave it at 450 after a right-hand card.
        x = 50
    End Sub

End Class
