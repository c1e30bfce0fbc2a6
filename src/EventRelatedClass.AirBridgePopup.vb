' Shows or deletes one air bridge owned by the regime whose turn it is. The bridge number comes
' from the AIRBRIDGENR key, and the regime id selects that bridge's row in the SE_Data 534 list.
' When DELETE_AIRBRIDGE is positive, the method sends every matching unit to AirBridgeInput and
' closes. Otherwise it builds the popup: a stats column, the from and to hexes, pictures of the
' attached units, a log table and a Cancel button. The Delete button writes DELETE_AIRBRIDGE, and
' a hidden AIRBRIDGENR field carries the bridge number forward.
Imports WindowsApplication1.NewEnums
Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_AirBridge_Popup(ByVal feedback As Integer)
        Dim AirbridgeNr As Integer
        Dim deleteNr As Integer
        Dim u1_counter As Integer
        Dim [lib] As String = "SE_Data"
        Dim row As Integer
        Dim Zonenr As Integer
        Dim fromX As Integer
        Dim fromY As Integer
        Dim toX As Integer
        Dim toY As Integer
        Dim rowFrom As String
        Dim rowTo As String
        Dim rowAirCur As String
        Dim rowAirStart As String
        Dim rowAirMax As String
        Dim rowStartMaxId As String
        Dim rowOpzegThreshold As String
        Dim rowOpzegChance As String
        Dim rowOpzegGeo As String
        Dim AirCurNr As Integer
        Dim AirStartNr As Integer
        Dim AirDamageNr As Integer
        Dim AirIdealNr As Integer

        Dim xpos As Integer
        Dim ypos As Integer
        Dim Tableypos As Integer
        Dim GeoX As Integer
        Dim GeoY As Integer
        Dim detachk As Boolean
        Dim ArmyCounter As Integer
        Dim airbridgeHexID As Integer
        Dim LogID As Integer

        ' In this list, column 0 is matched against a hex's Zones value, and column 7 holds the
        ' zone name shown for the from and to hexes.
        Dim LogStrlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 123, 0, 0))

        Dim LogData As Integer
        ' LogData holds one row per bridge. Column 0 is the regime id, 1-2 the from hex, 3-4 the
        ' to hex, 5 current points, 6 start points, 7 damage percent, 8 bridge number, 9-10
        ' GeoX/GeoY and 11 ideal start points. LogID rows hold the regime id, bridge number, text
        ' and extra text.
        LogData = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        LogID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 535, 0, 0))
        Dim FromTooStrList As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim TableStrList As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim Tablecolor As IO_ColNr = IO_ColNr.White
        Dim EvID As Integer = CheckGetEventByLib("SE_Present", 850, 0, 0)

        ' Val yields 0 for text that is not numeric, so an unset delete key selects the display
        ' branch.
        AirbridgeNr = Val(CheckUDSKey("AIRBRIDGENR", "", 0, 0))
        deleteNr = Val(CheckUDSKey("DELETE_AIRBRIDGE", "", 0, 0))

        Dim ZonesVar As Integer = game.Data.FindLibVar("Zones", [lib])
        ' Zonenr is the regime's id and is matched against list columns, while ArmyCounter is the
        ' turn index and is matched against each unit's Regime field.
        Zonenr = game.Data.RegimeObj(game.Data.Turn).id
        ArmyCounter = game.Data.Turn
        ' The row must match both the regime id and the bridge number. If no row matches, the
        ' method returns before clearing or drawing anything.
        row = game.Data.StringListObj(LogData).FindRow2(0, Zonenr, 8, AirbridgeNr)
        If row = (-1) Then Exit Sub

        rowFrom = ""
        rowTo = ""
        rowAirCur = ""
        rowAirStart = ""
        rowAirMax = ""
        rowOpzegThreshold = ""
        rowOpzegChance = ""
        rowOpzegGeo = ""
        fromX = Val(game.Data.StringListObj(LogData).Data(row, 1))
        fromY = Val(game.Data.StringListObj(LogData).Data(row, 2))

        toX = Val(game.Data.StringListObj(LogData).Data(row, 3))
        toY = Val(game.Data.StringListObj(LogData).Data(row, 4))

        AirCurNr = Val(game.Data.StringListObj(LogData).Data(row, 5))
        AirStartNr = Val(game.Data.StringListObj(LogData).Data(row, 6))
        AirDamageNr = Val(game.Data.StringListObj(LogData).Data(row, 7))
        airbridgeHexID = Val(game.Data.StringListObj(LogData).Data(row, 8))
        GeoX = Val(game.Data.StringListObj(LogData).Data(row, 9))
        GeoY = Val(game.Data.StringListObj(LogData).Data(row, 10))
        AirIdealNr = Val(game.Data.StringListObj(LogData).Data(row, 11))
        ' The letter form of the bridge number is used as the popup title.
        rowOpzegGeo = game.HandyFunctionsObj.CovertNumberToLetter(airbridgeHexID)

        If deleteNr > 0 Then
            ' Walks every unit from the highest index down to 0. A unit qualifies only if it is
            ' not predefined, belongs to this regime and stands on the bridge's from hex.
            For u1_counter = game.Data.UnitCounter To 0 Step -1
                If game.Data.UnitObj(u1_counter).PreDef = -1 And game.Data.UnitObj(u1_counter).Regime = game.Data.Turn Then

                    If game.Data.UnitObj(u1_counter).X = fromX And game.Data.UnitObj(u1_counter).Y = fromY Then
                        Dim hisId As Integer = game.Data.UnitObj(u1_counter).Historical
                        If hisId > -1 Then
                            ' Historical vars 55, 56 and 57 hold the unit's bridge id and
                            ' destination. A unit counts only if the id is positive and the
                            ' destination equals this bridge's to hex.
                            Dim unitAirBridgeId As Integer = game.Data.HistoricalUnitObj(hisId).GiveHisVarValue(55) 'AirBridgeId
                            If unitAirBridgeId > 0 Then
                                Dim unitAirBridgeToX As Integer = game.Data.HistoricalUnitObj(hisId).GiveHisVarValue(56) 'AirBridgeToX
                                Dim unitAirBridgeToY As Integer = game.Data.HistoricalUnitObj(hisId).GiveHisVarValue(57) 'AirBridgeToY
                                If unitAirBridgeToX = toX And unitAirBridgeToY = toY Then 'match
                                    game.HandyFunctionsObj.AirBridgeInput(u1_counter, fromX, fromY, toX, toY)
                                End If
                            End If
                        End If
                    End If

                End If

            Next
            ' The screen is cleared and the method returns without setting POPUP or drawing the
            ' popup.
            IO_AddClear()
            Exit Sub
        End If

        ' POPUP is flagged before anything is drawn, so every later IO call belongs to this popup.
        SetUDSKey("POPUP", 1)


        IO_AddClear()
        ' Keeps the bridge number on screen so that the event fired by the Delete button can read
        ' the same AIRBRIDGENR value again.
        IO_AddHidden("AIRBRIDGENR", AirbridgeNr)

        xpos = 30
        ypos = 30

        'backgrond box
        IO_AddTemporaryPic(30, 100, 700, 140, "shadow/random/whiteblock3.png", Color.FromArgb(60, 255, 255, 255), 0)

        'right panel
        IO_AddTemporaryPic(750, 100, 375, 300, "shadow/random/whiteblock.png", Color.FromArgb(128, 255, 255, 255), 0)

        ' The from hex counts only while this regime still owns it; otherwise it is shown as lost.
        ' A hex in a zone shows the zone and hex names, and coordinates are appended only when the
        ' hex name has no "(".
        If game.Data.MapObj(0).HexObj(fromX, fromY).Regime = game.Data.Turn Then
            Dim tmpValue As Integer = game.Data.MapObj(0).HexObj(fromX, fromY).GetHexLibVarValue(ZonesVar)
            If tmpValue > 0 Then
                Dim ZoneName As String = game.Data.StringListObj(LogStrlist).GetData(0, tmpValue, 7)
                rowFrom = "Zone '" + ZoneName + "' " + game.HandyFunctionsObj.GetHexName(fromX, fromY, 0, False)
                If InStr(rowFrom, "(") < 1 Then
                    rowFrom += " (" + fromX.ToString + "," + fromY.ToString + ")"
                End If
            Else
                rowFrom = fromX.ToString + "," + fromY.ToString
            End If

        Else
            rowFrom = "** Lost **"
        End If
        ' Unlike the from hex, the destination is accepted under any owning regime and is only
        ' lost when the hex has no regime.
        If game.Data.MapObj(0).HexObj(toX, toY).Regime > -1 Then
            Dim tmpValue As Integer = game.Data.MapObj(0).HexObj(toX, toY).GetHexLibVarValue(ZonesVar)
            If tmpValue > 0 Then
                Dim ZoneName As String = game.Data.StringListObj(LogStrlist).GetData(0, tmpValue, 7)
                rowTo = "Zone '" + ZoneName + "' " + game.HandyFunctionsObj.GetHexName(toX, toY, 0, False)
                If InStr(rowTo, "(") < 1 Then
                    rowTo += " (" + toX.ToString + "," + toY.ToString + ")"
                End If
            Else
                rowTo = toX.ToString + "," + toY.ToString
            End If
        Else
            rowTo = "** Lost **"
        End If
        rowAirCur = AirCurNr.ToString
        rowAirStart = AirStartNr.ToString
        ' Next-turn points are worked out now from the regime and bridge number, not read from the
        ' stored row.
        rowStartMaxId = game.HandyFunctionsObj.Air_getNextTurnAirPoints(game.Data.Turn, airbridgeHexID).ToString
        ' GeoY, column 10, is what the popup labels as maximum transport size.
        rowOpzegThreshold = GeoY.ToString
        rowOpzegChance = AirDamageNr.ToString + "%"
        rowAirMax = AirIdealNr.ToString
        ypos += 5

        IO_AddText("Airbridge '" + rowOpzegGeo + "'", xpos - 4 + 10, ypos - 60, 800, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        ypos += 50
        IO_AddText("Detailed info on this specific air bridge.", xpos + 3 + 10, ypos - 15, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        ' The button stores 1 under DELETE_AIRBRIDGE and is tied to event EvID, which makes the
        ' delete branch above reachable.
        IO_AddButton("Delete", xpos + 785, ypos - 42, 220, "DELETE_AIRBRIDGE", 1, 0, "Click to remove this Air Bridge by detaching all Air Units from it", EvID, 0)

        xpos = 45
        ypos = 105

        IO_AddText("Current Air Points", xpos, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(rowAirCur, xpos + 200, ypos, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
        ypos += 20

        IO_AddText("Start Air Points", xpos, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(rowAirStart, xpos + 200, ypos, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
        ypos += 20

        IO_AddText("Ideal Start Air Points", xpos, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(rowAirMax, xpos + 200, ypos, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
        ypos += 20

        IO_AddText("Next Turn Air Points", xpos, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(rowStartMaxId, xpos + 200, ypos, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
        ypos += 20

        IO_AddText("Maximum Transport Size", xpos, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(rowOpzegThreshold, xpos + 200, ypos, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
        ypos += 20

        IO_AddText("Damage Percentage", xpos, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(rowOpzegChance, xpos + 200, ypos, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)

        xpos = 340
        ypos = 105

        IO_AddText("From: ", xpos, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(rowFrom, xpos + 50, ypos, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
        ypos += 20

        IO_AddText("Too: ", xpos, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(rowTo, xpos + 50, ypos, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
        ypos += 20

        xpos = 800
        ypos = 105

        ' fromX, fromY, toX and toY are reused as scratch here, so after this loop they no longer
        ' hold the bridge's endpoints.
        For row = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(row).Regime = ArmyCounter Then

                If game.Data.UnitObj(row).PreDef = -1 And game.Data.UnitObj(row).X > -1 Then
                    'has unit a hisrecord?
                    fromX = game.Data.UnitObj(row).Historical
                    If fromX > -1 Then
                        fromY = game.Data.HistoricalUnitObj(fromX).GiveHisVarValue(55)  'has unit airbridgeID?
                        If fromY > 0 Then
                            'yes
                            'is unit on this road then??
                            toX = game.Data.HistoricalUnitObj(fromX).GiveHisVarValue(56) 'AirBridgeToX
                            toY = game.Data.HistoricalUnitObj(fromX).GiveHisVarValue(57) 'AirBridgeToY
                            ' The bridge row is looked up from the unit's current hex and its
                            ' stored destination, not from this bridge's from hex. The unit is
                            ' then listed only if that row's column 8 equals AirbridgeNr.
                            fromX = game.HandyFunctionsObj.Air_getAirBridgeRowNr(game.Data.RegimeObj(ArmyCounter).id, game.Data.UnitObj(row).X, game.Data.UnitObj(row).Y, toX, toY)
                            If fromX > -1 Then
                                Dim unitHexID As Integer = Val(game.Data.StringListObj(LogData).Data(fromX, 8)) 'airb hexid

                                If unitHexID = AirbridgeNr Then
                                    xpos = 790
                                    IO_AddUnitPic(xpos, ypos, 0, row, False)
                                    xpos = 870
                                    ' Each listed unit moves ypos down by the name's text height
                                    ' plus 65.
                                    ypos += IO_AddText(game.Data.UnitObj(row).Name, xpos, ypos + 20, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

                                    ypos += 65
                                End If
                            End If 'has airid zonenr?

                        End If 'has airid?
                    End If 'has histoid
                End If 'is unit?
            End If 'correct regime?
        Next 'next unit
        ' ypos still at its starting 105 means no unit was listed, so a placeholder line is drawn
        ' instead.
        If ypos = 105 Then
            ypos += IO_AddText("Currently no Air Units attached", 750, ypos + 20, 350, IO_ColNr.Black, IO_FontNr.Small, True, False, False, False)
            ypos += 65
        End If

        xpos = 33
        ypos = 265

        '----------------------------------------------------------------
        'Make logstring
        '----------------------------------------------------------------
        Dim TmpStrList As Integer
        Dim TmpStrClass2 As StringListClass
        ' The shared SE_IO 392 list is cleared and rebuilt on every call, so the table shows only
        ' this bridge's log.
        TmpStrList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 392, 0, 0))
        TmpStrClass2 = game.Data.StringListObj(TmpStrList)
        TmpStrClass2.Clear()
        TmpStrClass2.AddCol(0, "#".ToUpper)
        TmpStrClass2.AddCol(1, "Log entry".ToUpper)

        TmpStrClass2.ColValueType(0) = LibVarValueType.Number
        TmpStrClass2.ColValueType(1) = LibVarValueType.Text

        TmpStrClass2.ColWidth(0) = 50
        TmpStrClass2.ColWidth(1) = 645

        ' The loop runs to Length inclusive. The same Length is used right after AddRowWithData to
        ' reach the row just added, so Length is treated as the last index.
        For row = 0 To game.Data.StringListObj(LogID).Length
            ' Only entries whose regime id and bridge number both match this bridge are shown.
            If CInt(Val(game.Data.StringListObj(LogID).Data(row, 0))) = Zonenr Then
                If CInt(Val(game.Data.StringListObj(LogID).Data(row, 1))) = airbridgeHexID Then 'hex airbridge
                    '---------------------------------------------------------------------------------------
                    'Styles
                    '----------------------------------------------------------------------------------------
                    detachk = False

                    rowFrom = game.Data.StringListObj(LogID).Data(row, 2)
                    If IsNothing(rowFrom) Then rowFrom = ""

                    rowTo = rowFrom
                    rowOpzegThreshold = game.Data.StringListObj(LogID).Data(row, 3)

                    If IsNothing(rowOpzegThreshold) Then rowOpzegThreshold = ""
                    ' Text over 73 characters is cut to 73 plus "...", so an 80-character entry
                    ' shows 76 characters. Shorter text gets "..." only when column 3 has extra
                    ' detail, to hint that there is more.
                    If Len(rowFrom) > 73 Then
                        rowFrom = Left(rowFrom, 73) + "..."
                    ElseIf rowOpzegThreshold.Length > 0 Then
                        rowFrom += "..."
                    End If

                    ' The # column shows the entry's row index in the log list, not a running
                    ' count.
                    TmpStrClass2.AddRowWithData(row.ToString, rowFrom)
                    ' The untrimmed text, followed on a new line by any column 3 detail, is stored
                    ' in the TempDesc of the row just added.
                    TmpStrClass2.TempDesc(TmpStrClass2.Length, 1) = rowTo
                    If rowOpzegThreshold.Length > 0 Then
                        TmpStrClass2.TempDesc(TmpStrClass2.Length, 1) += vbNewLine + rowOpzegThreshold

                    End If

                End If
            End If 'correct regime?
        Next

        ' The table height is the screen height minus 800, plus 220 when GuiDown is set, and never
        ' below 200. For example, 1080 gives 280 or 500, while 900 gives 100, which is raised to
        ' 200.
        Tableypos = game.ScreenHeight - 800

        If game.EditObj.GuiDown Then
            Tableypos += 220
        End If
        If Tableypos < 200 Then
            Tableypos = 200
        End If

        ' With ypos at 265, the table starts at 255, and Cancel sits 10 pixels below the table's
        ' bottom.
        ypos -= 10
        IO_AddTable(TmpStrList, xpos, ypos, 695, Tableypos, 25)

        ypos += Tableypos + 10
        ' Cancel writes 0 under CHOICE and passes -1 where Delete passes EvID.
        IO_AddButton("Cancel", xpos, ypos, 100, "CHOICE", 0, 0, "Exit Popup", -1, 0)

    End Sub
End Class
