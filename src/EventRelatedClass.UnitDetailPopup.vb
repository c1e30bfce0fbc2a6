' Builds the unit detail popup and applies the changes posted from it, reading every input from
' UDS keys that earlier clicks have set. On each call it resolves the unit, works out whether an
' OHQ panel is allowed, clears the output and then does one of two things. When FLAGUPDATE is set,
' it writes the posted flag and slider values and returns without drawing. SHQ-type units get
' these values in their instruction list, and other units get them in historical variables 42 to
' 45 of matching units under a chosen HQ. Otherwise, unless TAB is 99, it draws the unit name, an
' Exit button and the content of tab 1, 4 or 42. Each button and flag pairs a UDS key with a
' value, which the next call reads back.
Option Explicit On
Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' The feedback argument is not read anywhere in the body. Everything the method needs comes
    ''' from UDS keys and from game.Data.
    ''' </summary>
    Public Sub Hardcoded_Gui_Unit_Detail_Popup(ByVal feedback As Integer)
        'Used when clicking on UNIT. Pops up a scroll window with unit statistics.
        Dim hasHQ As Integer  'greater than -1 if there is a HQ selected
        Dim HQUnit As Integer   'current HQ unit selected
        Dim HQType As Integer
        Dim HQRegime As Integer
        Dim allowOHQ As Boolean 'false if this unit is not allowed an OHQ assignement

        ' Each lookup below resolves a numbered list in a script library through
        ' CheckStringlistID. GetStringListByID then turns that into an index usable with
        ' game.Data.StringListObj.
        Dim libScript As String = "SE_Data"
        Dim repair_yesno As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 123, 0, 0))
        Dim equiplim_yesno As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 160, 0, 0))
        Dim stringlimittype As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 148, 0, 0))
        Dim stringlimitquantity As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 144, 0, 0))
        ' stringitems supplies the item names for tabs 4 and 42. It is read in column 1, with the
        ' item id as the row.
        Dim stringitems As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 149, 0, 0))
        Dim stringRegime As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 236, 0, 0))
        Dim repair_max_yesno As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 166, 0, 0))
        Dim conquer_found_yesno As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 241, 0, 0))
        Dim phaynotnow_yesno As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 196, 0, 0))
        Dim relocategrouptype_yesno As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libScript, 204, 0, 0))
        ' debug_use feeds the Unit Logs text in the debug section. A row is used when its column 1
        ' equals the historical ID and its column 2 equals 1.
        Dim debug_use As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID("SE_Data", 293, 0, 0))

        ' These two are raw results of CheckStringlistID and are not passed through
        ' GetStringListByID like the values above.
        Dim savelib_IO As Integer = Me.CheckStringlistID("SE_IO", 158, 0, 0)
        Dim savelib_present As Integer = Me.CheckStringlistID("SE_Present", 165, 0, 0)


        Dim unit_to_show As Integer = Val(Me.CheckUDSKey("UNIT", "", 0, 0))
        Dim i, i2, startY, startX, height, colX As Integer
        Dim str, str2 As String


        'Reset variables on the content screen
        HQUnit = -1
        ' These defaults stay -1 when unit_to_show is negative, so nothing further below looks up
        ' a unit or a historical record in that case.
        HQType = -1
        ' DefaultColor is declared here but not referenced later in the method.
        Dim DefaultColor As IO_ColNr = IO_ColNr.White
        HQRegime = -1
        Dim thisHistoricalID As Integer = -1

        If unit_to_show > -1 Then
            ' thisRegimeNumber is an index into RegimeObj. Its id field is read into thisRegimeId.
            Dim thisRegimeNumber = game.Data.UnitObj(unit_to_show).Regime
            Dim thisRegimeId As Integer = game.Data.RegimeObj(thisRegimeNumber).id
            str = game.Data.UnitObj(unit_to_show).Name
            'Retrieves the HQ if there is one, and the HQType
            HQUnit = game.Data.UnitObj(unit_to_show).HQ
            thisHistoricalID = game.Data.UnitObj(unit_to_show).Historical
            If thisHistoricalID > -1 Then
                ' HQType comes from historical variable 61. It is read only when a historical
                ' record exists, because index -1 is never passed to HistoricalUnitObj here.
                HQType = game.Data.HistoricalUnitObj(thisHistoricalID).GiveHisVarValue(61)
            End If

        End If

        ' Example: a unit with a historical record of a type below SHQ and variable 11 equal to 0
        ' keeps allowOHQ True. A unit of type SHQ or above, or one with variable 11 above 0, ends
        ' up False.
        allowOHQ = thisHistoricalID > -1


        ' AndAlso short-circuits, so these indexing checks are skipped when thisHistoricalID is
        ' -1.
        If allowOHQ AndAlso game.Data.HistoricalUnitObj(thisHistoricalID).Type >= tHistUnitType.SHQ Then
            allowOHQ = False
        End If

        If allowOHQ AndAlso game.Data.HistoricalUnitObj(thisHistoricalID).GiveHisVarValue(11) > 0 Then
            allowOHQ = False
        End If


        Dim activeTabID As Integer = Val(Me.CheckUDSKey("TAB", "", 0, 0))
        ' FLAG2 to FLAG7 carry the option value of whichever flag the player picked in each row.
        ' Their keys are the flagKey strings used by IO_AddFlag further down.
        Dim flagupdate As Integer = Val(Me.CheckUDSKey("FLAGUPDATE", "", 0, 0))
        Dim flagIntercept As Integer = Val(Me.CheckUDSKey("INTERCEPTFLAG", "", 0, 0))
        Dim flag2 As Integer = Val(Me.CheckUDSKey("FLAG2", "", 0, 0))
        Dim flag3 As Integer = Val(Me.CheckUDSKey("FLAG3", "", 0, 0))
        Dim flag4 As Integer = Val(Me.CheckUDSKey("FLAG4", "", 0, 0))
        Dim flag5 As Integer = Val(Me.CheckUDSKey("FLAG5", "", 0, 0))
        Dim flag6 As Integer = Val(Me.CheckUDSKey("FLAG6", "", 0, 0))
        Dim flag7 As Integer = Val(Me.CheckUDSKey("FLAG7", "", 0, 0))
        Dim replacementPercentUpdate As Integer = Val(Me.CheckUDSKey("SLIDER1", "", 0, 0))

        If activeTabID < 1 Then
            activeTabID = 1
        End If

        ' POPUP is set to 1 on every call, including update calls and the close call for tab 99.
        Me.SetUDSKey("POPUP", 1)

        ' The clear happens before the update branch, so an update call ends with empty content.
        IO_AddClear()
        If flagupdate > 0 Then

            If game.Data.HistoricalUnitObj(thisHistoricalID).Type >= tHistUnitType.SHQ Then
                'Logistics of an individual SHQ only for now
                'Remember that operation is against the unit itself, not OHQ
                game.Data.UnitObj(unit_to_show).lisInstructions.Add(2, flag2, 0, 0, 0, 0, 0, True, False)
                game.Data.UnitObj(unit_to_show).lisInstructions.Add(3, flag3, 0, 0, 0, 0, 0, True, False)
                game.Data.UnitObj(unit_to_show).lisInstructions.Add(5, flag5, 0, 0, 0, 0, 0, True, False)
                game.Data.UnitObj(unit_to_show).lisInstructions.Add(6, flag6, 0, 0, 0, 0, 0, True, False)
                game.Data.UnitObj(unit_to_show).lisInstructions.Add(12, flag7, 0, 0, 0, 0, 0, True, False)
            Else
                Dim overrideUnitID As Integer = unit_to_show
                ' Historical variables 1 and 3 are the sub type and sub regime. A unit counts as
                ' "the same kind" only when both match these values.
                Dim thisSubType As Integer = game.Data.HistoricalUnitObj(thisHistoricalID).GiveHisVarValue(1)
                Dim thisSubRegime As Integer = game.Data.HistoricalUnitObj(thisHistoricalID).GiveHisVarValue(3)
                Dim thisSubAllowsOHQ As Integer = Val(game.Data.StringListObj(stringRegime).GetData(0, thisSubType, 4))
                If game.Data.UnitObj(unit_to_show).IsHQ = True Then
                    'Change the overrideUnitID because we want to have this done by all sub units (unless you want to let the changer specifically select which unit
                    'we want to apply the information to)
                    overrideUnitID = unit_to_show
                ElseIf thisSubAllowsOHQ = 1 Then
                    'We want to apply it to the chosen unit
                    overrideUnitID = unit_to_show
                Else
                    'If we are not the highest OHQ allowed this is unnecessary, so we change the target to the local OHQ
                    If game.Data.UnitObj(unit_to_show).HQ > -1 Then overrideUnitID = game.Data.UnitObj(unit_to_show).HQ
                End If
                'Now do the search of all other units that should be changed as well
                If Me.Helper_AirEnabled() = True And Me.CheckUDSKey("INTERCEPTFLAG", "", 0, 0) <> "KEY_NOT_FOUND" Then
                    ' The intercept flag is written only when air is enabled and the flag was
                    ' posted. Otherwise the unit keeps its previous value.
                    game.Data.UnitObj(unit_to_show).SOInterceptRdnStop = flagIntercept
                End If
                ' The chosen unit gets the slider value even when the loop below does not select
                ' it.
                If replacementPercentUpdate > 0 Then game.Data.UnitObj(unit_to_show).SOReplacementPercent = replacementPercentUpdate
                ' The loop is inclusive of UnitCounter. It touches only units with PreDef -1 that
                ' belong to the regime whose turn it is, game.Data.Turn.
                For i2 = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i2).PreDef = -1 And game.Data.UnitObj(i2).Regime = game.Data.Turn Then
                        ' This reaches the target and its direct subordinates only. Example: with
                        ' overrideUnitID 7, a unit whose HQ is 7 is updated, but a unit whose HQ
                        ' is a subordinate of 7 is not.
                        If game.Data.UnitObj(i2).HQ = overrideUnitID Or i2 = overrideUnitID Then
                            'This is a local unit that is subordinate to this HQ OR the HQ itself
                            Dim otherHistID As Integer = game.Data.UnitObj(i2).Historical
                            Dim otherType As Integer = game.Data.HistoricalUnitObj(otherHistID).GiveHisVarValue(1)
                            Dim otherRegime As Integer = game.Data.HistoricalUnitObj(otherHistID).GiveHisVarValue(3)
                            If thisSubType = otherType And thisSubRegime = otherRegime Then
                                'if a subordinate unit HQ of the exact same kind, set it to the same
                                If replacementPercentUpdate > 0 Then game.Data.UnitObj(i2).SOReplacementPercent = replacementPercentUpdate
                                game.Data.HistoricalUnitObj(otherHistID).SetHisVarValue(42, flag2)
                                game.Data.HistoricalUnitObj(otherHistID).SetHisVarValue(43, flag3)
                                game.Data.HistoricalUnitObj(otherHistID).SetHisVarValue(44, flag4)
                                game.Data.HistoricalUnitObj(otherHistID).SetHisVarValue(45, flag5)
                            End If
                        End If
                    End If
                Next
            End If

            ' The method returns without redrawing. The cleared content stays as the result of
            ' this call.
            Exit Sub

        End If


        ' TAB 99 comes from the Exit button. It skips all drawing, leaving the cleared content.
        If activeTabID <> 99 Then 'if not closing screen entirely
            ' Storing UNIT as a hidden value lets the next call, triggered by any button here,
            ' find the same unit again through CheckUDSKey.
            Me.IO_AddHidden("UNIT", unit_to_show)
            startX = 50
            startY = 45

            'Draw a button to leave the scroll screen and turn off the popup switch
            startY = startY + Me.IO_AddTextAndReturnHeight(str, startX, startY, 1000, IO_ColNr.Black, IO_FontNr.SmallHeader)
            startY = startY + 10

            ' popupEvent is the event found for SE_Present entry 524. It is handed to every button
            ' in the popup.
            Dim popupEvent As Integer = Me.CheckGetEventByLib("SE_Present", 524, 0, 0)

            ' Exit sits 640 pixels to the right on the row under the header and posts TAB = 99.
            Me.IO_AddButton("Exit", startX + 640, startY, 150, "TAB", 99, 0, "Click to close zone detail popup", popupEvent, 0)

            ' Tab 4 merges log entries per item. Type 202 entries supply the REQUESTED column
            ' through AddWeight, and type 105 entries supply the RECEIVED column through Data1. In
            ' both cases LogData1 is the item id and LogData3 is the amount.
            If activeTabID = 4 Then
                Dim activeList As New SimpleList
                For i = 0 To game.Data.UnitObj(unit_to_show).LogCounter
                    If game.Data.UnitObj(unit_to_show).LogType(i) = 202 Then
                        activeList.AddWeight(game.Data.UnitObj(unit_to_show).LogData1(i), game.Data.UnitObj(unit_to_show).LogData3(i), 0, 0, 0, 0, 0, True, False, False)
                    ElseIf game.Data.UnitObj(unit_to_show).LogType(i) = 105 Then
                        activeList.AddData(game.Data.UnitObj(unit_to_show).LogData1(i), 1, game.Data.UnitObj(unit_to_show).LogData3(i))
                    End If
                Next
                ' ReverseSort reorders the merged rows before they are listed.
                activeList.ReverseSort()
                ' A Counter of -1 means no matching logs, and then not even the header row is
                ' drawn.
                If activeList.Counter > -1 Then
                    IO_AddText("ITEM", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText("REQUESTED", startX + 300, startY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText("RECEIVED", startX + 430, startY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    startY = startY + 20
                    For i = 0 To activeList.Counter
                        ' i2 is the item id. It indexes row i2 of stringitems for the item's name
                        ' in column 1.
                        i2 = activeList.Id(i)
                        Dim invertedWeight = activeList.Weight(i)
                        Dim receivedValue = activeList.Data1(i)
                        str = game.Data.StringListObj(stringitems).GetData(0, i2, 1)
                        IO_AddText(str, startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddText(invertedWeight.ToString, startX + 300, startY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddText(receivedValue.ToString, startX + 430, startY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        startY = startY + 20
                    Next
                End If
            End If


            ' Tab 42 follows the same pattern as tab 4. The QUANTITY column starts from the unit's
            ' own item list weights, and type 101 logs add the DELIVERED column through Data1.
            If activeTabID = 42 Then
                Dim activeList As New SimpleList
                'Go through all items
                For i = 0 To game.Data.UnitObj(unit_to_show).items.list.Counter
                    activeList.AddWeight(game.Data.UnitObj(unit_to_show).items.list.Id(i), game.Data.UnitObj(unit_to_show).items.list.Weight(i), 0, 0, 0, 0, 0, True, False, False)
                Next
                'Go through logs
                For i = 0 To game.Data.UnitObj(unit_to_show).LogCounter
                    If game.Data.UnitObj(unit_to_show).LogType(i) = 101 Then
                        activeList.AddData(game.Data.UnitObj(unit_to_show).LogData1(i), 1, game.Data.UnitObj(unit_to_show).LogData3(i))
                    End If
                Next
                activeList.ReverseSort()
                If activeList.Counter > -1 Then
                    IO_AddText("ITEM", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText("QUANTITY", startX + 300, startY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText("DELIVERED", startX + 450, startY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    startY = startY + 20
                    For i = 0 To activeList.Counter
                        i2 = activeList.Id(i)
                        Dim readyweight = activeList.Weight(i)
                        Dim receivedValue = activeList.Data1(i)
                        str = game.Data.StringListObj(stringitems).GetData(0, i2, 1)
                        IO_AddText(str, startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddText(readyweight.ToString, startX + 300, startY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddText(receivedValue.ToString, startX + 450, startY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        startY = startY + 20
                    Next
                End If
            End If


            ' Tab 1 shows either the SHQ logistics rows or the OHQ quality rows, then the debug
            ' section when it applies.
            If activeTabID = 1 Then
                'order flags for HQ logistics, and with slider the replacement percentage.
                If thisHistoricalID > -1 AndAlso game.Data.HistoricalUnitObj(thisHistoricalID).Type = tHistUnitType.SHQ Then
                    startX = 50
                    IO_AddText("SHQ Logistics limitations", startX, startY, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                    startY = startY + 40
                    Dim maxStatValue As Integer = 6
                    'Change limit to flag number 7 if we allow for OHQ air interceptor setting
                    If game.EventRelatedObj.Helper_AirEnabled() = True Then
                        maxStatValue = 7
                    End If
                    For i = 2 To maxStatValue
                        If i <> 4 Then
                            startX = 50
                            Dim current_set As Integer = game.Data.UnitObj(unit_to_show).lisInstructions.FindWeight(If(i = 7, 12, i), -1, -1, -1, -1, -1)
                            ' flagKey is assigned by exactly one of the If blocks below for each
                            ' row that reaches here: 2, 3, 5, 6 or 7.
                            Dim flagKey As String
                            If i = 2 Then
                                IO_AddText("SHQ => Zone", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                flagKey = "FLAG2"
                            End If
                            If i = 3 Then
                                IO_AddText("SHQ => Unit", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                flagKey = "FLAG3"
                            End If
                            If i = 5 Then
                                IO_AddText("Zone => SHQ", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                flagKey = "FLAG5"
                            End If
                            If i = 6 Then
                                IO_AddText("Repl. => Unit", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                flagKey = "FLAG6"
                            End If
                            If i = 7 Then
                                IO_AddText("Max Air Dam%", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                flagKey = "FLAG7"
                            End If
                            startX = 200
                            Dim dsp_value As Integer = 0
                            ' The row offers 0, 10, 20, 30, 40, 60, 80 and 100 percent, and a
                            ' stored value of 0 or below marks the 0% flag. Example: a stored 50
                            ' matches none of the options, so no flag in the row is marked.
                            If current_set <= 0 Then
                                dsp_value = 1
                            End If
                            ' All flags in a row share flagKey and the row number i, and each
                            ' carries its own option value. Picking one posts that value under the
                            ' key, such as FLAG5 = 20.
                            Me.IO_AddFlag(startX, startY, "", flagKey, 0, 0, dsp_value, i, 0)
                            startX = startX + 40
                            str = "0%"
                            IO_AddText(str, startX, startY + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            startX = startX + 40

                            dsp_value = 0
                            If current_set = 10 Then
                                dsp_value = 1
                            End If
                            Me.IO_AddFlag(startX, startY, "", flagKey, 10, 0, dsp_value, i, 0)
                            startX = startX + 40
                            str = "10%"
                            IO_AddText(str, startX, startY + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            startX = startX + 40

                            dsp_value = 0
                            If current_set = 20 Then
                                dsp_value = 1
                            End If
                            Me.IO_AddFlag(startX, startY, "", flagKey, 20, 0, dsp_value, i, 0)
                            startX = startX + 40
                            str = "20%"
                            IO_AddText(str, startX, startY + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            startX = startX + 40

                            dsp_value = 0
                            If current_set = 30 Then
                                dsp_value = 1
                            End If
                            Me.IO_AddFlag(startX, startY, "", flagKey, 30, 0, dsp_value, i, 0)
                            startX = startX + 40
                            str = "30%"
                            IO_AddText(str, startX, startY + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            startX = startX + 40

                            dsp_value = 0
                            If current_set = 40 Then
                                dsp_value = 1
                            End If
                            Me.IO_AddFlag(startX, startY, "", flagKey, 40, 0, dsp_value, i, 0)
                            startX = startX + 40
                            str = "40%"
                            IO_AddText(str, startX, startY + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            startX = startX + 40

                            dsp_value = 0
                            If current_set = 60 Then
                                dsp_value = 1
                            End If
                            Me.IO_AddFlag(startX, startY, "", flagKey, 60, 0, dsp_value, i, 0)
                            startX = startX + 40
                            str = "60%"
                            IO_AddText(str, startX, startY + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            startX = startX + 40


                            dsp_value = 0
                            If current_set = 80 Then
                                dsp_value = 1
                            End If
                            Me.IO_AddFlag(startX, startY, "", flagKey, 80, 0, dsp_value, i, 0)
                            startX = startX + 40
                            str = "80%"
                            IO_AddText(str, startX, startY + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            startX = startX + 40

                            dsp_value = 0
                            If current_set = 100 Then
                                dsp_value = 1
                            End If
                            Me.IO_AddFlag(startX, startY, "", flagKey, 100, 0, dsp_value, i, 0)
                            startX = startX + 40
                            str = "100%"
                            IO_AddText(str, startX, startY + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            startX = startX + 40

                            ' Each option takes 80 pixels: 40 for the flag and 40 for its label.
                            ' Eight options end near x = 840, and rows are spaced 40 pixels apart.
                            startY = startY + 40

                        End If
                    Next

                    startX = 50
                    startY = startY + 20
                    game.EventRelatedObj.Helper_AirEnabled()
                    startX = 50

                    startY = startY + 20

                    Me.IO_AddButton("UPDATE", startX, startY, 250, "FLAGUPDATE", 1, 0, "Click to confirm the logistics limitations given above.", popupEvent, 4)
                    startY = startY + 60

                ElseIf allowOHQ = True Then

                    startX = 50
                    ' The replacement percentage and the colour block read
                    ' game.EditObj.UnitSelected rather than unit_to_show.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent < 1 Then
                        IO_AddText("Unit is in the process of Disbanding.", startX, startY, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        startY = startY + 35
                        startY = startY + 20
                    Else
                        IO_AddText("Current Replacement Percentage: " & game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent.ToString & "%", startX, startY, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        startY = startY + 35

                        ' The slider runs from 25 to 100 and starts at the current percentage.
                        ' When the unit is disbanding no slider is drawn, so SLIDER1 stays 0 and
                        ' the update leaves the percentage alone.
                        Me.IO_AddSlider("New Replacement Percentage = <value>%", "SLIDER1", game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent, 25, 100, startX, startY, 500, IO_ColNr.Black, IO_FontNr.Regular, -1)
                        startY = startY + 70
                    End If

                    startX = 50

                    IO_AddText("Quality levels of troops & equipment for unit:", startX, startY, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)

                    startY = startY + 35

                    'Loop for the quality settings of unit troops and equipment

                    For i = 2 To 5


                        startX = 50
                        Dim current_set As Integer = game.Data.HistoricalUnitObj(thisHistoricalID).GiveHisVarValue(40 + i)

                        Dim flagKey As String
                        If i = 2 Then
                            IO_AddText("Low Quality", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            flagKey = "FLAG2"
                        End If
                        If i = 3 Then
                            IO_AddText("Regular Quality", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            flagKey = "FLAG3"
                        End If
                        If i = 4 Then
                            IO_AddText("High Quality", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            flagKey = "FLAG4"
                        End If
                        If i = 5 Then
                            IO_AddText("Elite Quality", startX, startY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            flagKey = "FLAG5"
                        End If


                        startX = 250
                        Dim dsp_value As Integer = 0
                        ' The three options are 0 for Allowed, 1 for Tolerated and 10 for
                        ' Disallowed. Any stored value of 0 or below shows as Allowed.
                        If current_set <= 0 Then
                            dsp_value = 1
                        End If
                        Me.IO_AddFlag(startX, startY, "", flagKey, 0, 0, dsp_value, i, 0)
                        startX = startX + 40
                        str = "Allowed"

                        IO_AddText(str, startX, startY + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        startX = startX + 150

                        dsp_value = 0
                        If current_set = 1 Then
                            dsp_value = 1
                        End If
                        Me.IO_AddFlag(startX, startY, "", flagKey, 1, 0, dsp_value, i, 0)
                        startX = startX + 40

                        str = "Tolerated"
                        IO_AddText(str, startX, startY + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        startX = startX + 150

                        dsp_value = 0
                        If current_set = 10 Then
                            dsp_value = 1
                        End If
                        Me.IO_AddFlag(startX, startY, "", flagKey, 10, 0, dsp_value, i, 0)
                        startX = startX + 40
                        str = "Disallowed"
                        IO_AddText(str, startX, startY + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        startX = startX + 150

                        startY = startY + 40

                    Next

                    'Add an OHQ color selector for HQ units
                    startX = 50
                    ' The colour selector appears only for an HQ whose historical type is below
                    ' SHQ. The swatch uses the unit's Red, Green and Blue at alpha 150.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True And game.Data.HistoricalUnitObj(thisHistoricalID).Type < tHistUnitType.SHQ Then
                        startY = startY + 10
                        IO_AddText("OHQ Color Code", startX, startY, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        startY = startY + 40
                        Me.IO_AddTemporaryPic(startX, startY, 180, 30, "shadow/random/whiteblock4.png", Drawing.Color.FromArgb(150, game.Data.UnitObj(game.EditObj.UnitSelected).Red,
                                                                                                               game.Data.UnitObj(game.EditObj.UnitSelected).Green,
                                                                                                               game.Data.UnitObj(game.EditObj.UnitSelected).Blue), 0)
                        ' This button posts HARD_RECOLORUNIT with the unit index instead of a TAB
                        ' or FLAG key.
                        Me.IO_AddButton("CHANGE COLOR", startX + 200, startY, 200, "HARD_RECOLORUNIT", game.EditObj.UnitSelected, 0, "Click to change color of HQ", popupEvent, 0)
                        startY = startY + 40

                    End If


                    startY = startY + 20
                    ' This UPDATE posts the same FLAGUPDATE = 1 as the SHQ panel. The update
                    ' branch picks the right target from the historical type.
                    Me.IO_AddButton("UPDATE", startX, startY, 250, "FLAGUPDATE", 1, 0, "Click to confirm the quality settings given above.", popupEvent, 4)
                    startY = startY + 60


                End If

                ' The debug listing runs on tab 1 for any unit with a historical record, whichever
                ' panel was drawn above it.
                If Me.Helper_IsDebug = True AndAlso thisHistoricalID > -1 Then

                    str = ""

                    ' The loop runs up to Length inclusive. Matching rows add their column 3 text,
                    ' one line each.
                    For i = 0 To game.Data.StringListObj(debug_use).Length
                        If CInt(Val(game.Data.StringListObj(debug_use).Data(i, 1))) = game.Data.HistoricalUnitObj(thisHistoricalID).ID Then
                            If CInt(Val(game.Data.StringListObj(debug_use).Data(i, 2))) = 1 Then
                                str = str & game.Data.StringListObj(debug_use).Data(i, 3) & vbNewLine
                            End If
                        End If
                    Next
                    ' Prefixing the historical ID makes str non-empty, so the Unit Logs block is
                    ' drawn even when no rows matched.
                    str = "Historical ID = " & game.Data.HistoricalUnitObj(thisHistoricalID).ID.ToString & vbNewLine & str
                    If str.Length > 0 Then
                        IO_AddText("Unit Logs", startX, startY, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                        startY = startY + 30
                        startY = startY + IO_AddTextAndReturnHeight(str, startX, startY, 800, IO_ColNr.Black, IO_FontNr.Small)

                    End If

                    startY = startY + 30
                    IO_AddText("Appendix", startX, startY, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    startY = startY + 30
                    ' Every historical variable is listed as its type key and value, at 15 pixels
                    ' per line.
                    For i = 0 To game.Data.HistoricalUnitObj(thisHistoricalID).HisVarCount
                        i2 = game.Data.HistoricalUnitObj(thisHistoricalID).HisVarType(i)
                        Dim value = game.Data.HistoricalUnitObj(thisHistoricalID).HisVarValue(i)
                        str = "Key " & i2.ToString
                        IO_AddText(str, startX, startY, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                        IO_AddText(value.ToString, startX + 350, startY, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                        startY = startY + 15

                    Next
                    startY = startY + 30

                    For i = 0 To game.Data.LibVarCounter
                        ' Only library variables of type HistoricalUnit whose instance id equals
                        ' this historical index are shown. A non-empty valueText is preferred over
                        ' the numeric value.
                        If game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnit AndAlso game.Data.LibVarObj(i).instanceId.id = thisHistoricalID Then
                            Dim value As String
                            If game.Data.LibVarObj(i).valueText.Length > 0 Then
                                value = game.Data.LibVarObj(i).valueText
                            Else
                                value = game.Data.LibVarObj(i).value.ToString
                            End If

                            str = "His.Libvar " & game.Data.LibVarObj(i).name

                            IO_AddText(str, startX, startY, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                            IO_AddText(value.ToString, startX + 350, startY, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                            startY = startY + 15

                        End If
                    Next

                End If

            End If


        End If
        startX = 50

    End Sub

End Class
