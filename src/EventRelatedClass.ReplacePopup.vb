' Builds the popup for replacing a subformation's equipment with troops held at the unit's supply
' HQ. The current selection is read from UDS keys and written back as hidden IO fields, so each
' redraw triggered by EV_Popup keeps its state. If the troops cannot be replaced, a single reason
' is shown and the routine stops. Otherwise it runs two move predictions to pick a pickup point
' and its logistic capacity. It then lists matching donor subformations as a clickable table, with
' a quantity slider and a REPLACE button that fires EV_Replace. TempValue(0) is snapshotted before
' the predictions and restored at the end.
Partial Public Class EventRelatedClass

    Sub Hardcoded_Gui_Replace_Popup(ByVal feedback As Integer)
        Dim SEStr As String = "SE_Data"
        Dim proceed As Boolean

        Dim UnitNr, QTY, CHOICE, PREVCHOICE, LIS_HQReach As Integer

        Dim ButtonText, ButtonTooltip As String
        Dim ButtonStyle As Integer
        Dim ButtonDone As Boolean

        Dim SLID_IO_Feedback As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim SLID_IO_Present As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim SLID_IO_PresentTab As Integer = game.HandyFunctionsObj.GetStringListByID(SLID_IO_Present)

        Dim SLID_SE_HUD4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 123, 0, 0))
        Dim SLID_SE_HUD37 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 160, 0, 0))
        Dim SLID_SE_HUD9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 148, 0, 0))
        Dim SLID_SE_HUD5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 144, 0, 0))
        Dim SLID_SE_HUD14 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 149, 0, 0))
        Dim SLID_SE_HUD1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 166, 0, 0))
        Dim SLID_SE_HUD12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 225, 0, 0))
        Dim SLID_SE_HUD15 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 228, 0, 0))
        Dim SLID_SE_HUD24 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 228, 0, 0))
        Dim SLID_SE_HUD20 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 236, 0, 0))
        Dim SLID_SE_HUD9_1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 238, 0, 0))
        Dim SLID_SE_HUD11 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 237, 0, 0))
        Dim SLID_SE_HUD2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 169, 0, 0))
        Dim SLID_SE_HUD29 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 168, 0, 0))
        Dim SLID_SE_HUD18 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 143, 0, 0))
        Dim SLID_SE_HUD16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEStr, 156, 0, 0))


        ' Value is later accepted as a second valid people owner (tv0) for donor subformations,
        ' alongside the player's original regime.
        Dim Value As Integer = Val(game.Data.StringListObj(SLID_SE_HUD16).GetData(0, 37, 2))
        Dim UserRegime As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' Writes the current player's regime id under both REGID and REGIMEID, together with the
        ' round, into the SE_HUD2 list.
        game.Data.StringListObj(SLID_SE_HUD2).SetData(0, "REGID", 1, UserRegime, True)
        game.Data.StringListObj(SLID_SE_HUD2).SetData(0, "REGIMEID", 1, UserRegime, True)
        game.Data.StringListObj(SLID_SE_HUD2).SetData(0, "ROUND", 1, game.Data.Round, True)
        Dim SFNr3 As Integer = Val(CheckUDSKey("SFNR", "", 0, 0))
        UnitNr = Val(CheckUDSKey("UNR", "", 0, 0))
        QTY = Val(CheckUDSKey("QTY", "", 0, 0))
        CHOICE = Val(CheckUDSKey("CHOICE", "", 0, 0))
        PREVCHOICE = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        ' A redraw that carries no new choice (CHOICE 0 or less) keeps the donor written as hidden
        ' PREVCHOICE on the previous render; for example, CHOICE 0 with PREVCHOICE 12 gives CHOICE
        ' 12.
        If CHOICE < 1 And PREVCHOICE > 0 Then CHOICE = PREVCHOICE

        Dim LIS_MyHistoricalID As Integer = game.Data.UnitObj(UnitNr).Historical
        Dim LIS_SHQ_ID As Integer = game.Data.UnitObj(UnitNr).HQ
        LIS_HQReach = game.Data.SFObj(SFNr3).People

        Dim LIS_CanLocalRecruit As Boolean = False

        ' A positive historical variable 11 marks the unit as able to recruit locally, and such
        ' units are refused below with the militia message.
        If game.Data.HistoricalUnitObj(LIS_MyHistoricalID).GiveHisVarValue(11) > 0 Then
            LIS_CanLocalRecruit = True
        End If


        ' An HQ unit acts as its own starting point for finding the supply HQ.
        If game.Data.UnitObj(UnitNr).IsHQ = True Then LIS_SHQ_ID = UnitNr

        Dim LIS_SHQ_HisID As Integer = -1
        If LIS_SHQ_ID > -1 Then LIS_SHQ_HisID = game.Data.UnitObj(LIS_SHQ_ID).Historical

        Dim DistributionUnit As Integer = -1
        ' The supply (distribution) unit is the HQ itself when its historical type is SHQ,
        ' otherwise that HQ's own HQ, one level up. It stays -1 when the unit has no HQ.
        If LIS_SHQ_HisID > -1 Then
            If game.Data.HistoricalUnitObj(LIS_SHQ_HisID).Type = tHistUnitType.SHQ Then
                DistributionUnit = LIS_SHQ_ID
            Else
                DistributionUnit = game.Data.UnitObj(LIS_SHQ_ID).HQ
            End If

        End If

        Dim SFType_Tr As Integer = game.Data.SFObj(SFNr3).Type


        Dim SFModelNr As Integer = 0

        ' The subformation type's Id is looked up in SE_HUD15 to get the model row. Column 1 of
        ' that row gives the model ID, and SE_HUD12 column 14 of the model gives the "based on"
        ' class used to match donors.
        SFModelNr = Val(game.Data.StringListObj(SLID_SE_HUD15).GetData(5, game.Data.SFTypeObj(SFType_Tr).Id, 0))


        Dim ModelID As Integer = 0
        ModelID = Val(game.Data.StringListObj(SLID_SE_HUD15).GetData(0, SFModelNr, 1))

        Dim SubSFModelID_upgrade As Integer = -1
        SubSFModelID_upgrade = Val(game.Data.StringListObj(SLID_SE_HUD15).GetData(0, SFModelNr, 9))
        Dim EV_Replace As Integer = CheckGetEventByLib("SE_Present", 582, 0, 0)
        Dim EV_Popup As Integer = CheckGetEventByLib("SE_Present", 581, 0, 0)
        Dim SFBasedOn As Integer = Val(game.Data.StringListObj(SLID_SE_HUD12).GetData(0, ModelID, 14))


        Dim UnitX As Integer = game.Data.UnitObj(UnitNr).X
        Dim UnitY As Integer = game.Data.UnitObj(UnitNr).Y

        ' The hidden fields are the only way SFNR, UNR and the current CHOICE survive into the
        ' next event call, so they are written before any visible element.
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        IO_AddHidden("SFNR", SFNr3)
        IO_AddHidden("UNR", UnitNr)
        IO_AddHidden("PREVCHOICE", CHOICE)


        ' TempY is a running vertical cursor; each element advances it by its height plus spacing.
        Dim TempX As Integer = 50
        Dim TempY As Integer = 0
        Dim TempMaxWidth As Integer = 800
        ButtonText = "REPLACE " & game.Data.SFTypeObj(game.Data.SFObj(SFNr3).Type).Name

        IO_AddText(ButtonText, TempX - 5, TempY, TempMaxWidth, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        TempY += 105

        ButtonTooltip = ""
        ' Reasons are checked in priority order and only the first match is shown. The routine
        ' then exits before the map snapshot, so TempValue(0) is left untouched on this path.
        If LIS_CanLocalRecruit = True Then
            ButtonTooltip = "Militia troops cannot have their equipment replaced. "
        ElseIf SFModelNr = -1 Or ModelID = -1 Then
            ButtonTooltip = "Selected troops are not based on one of your Models and can thus not be replaced."
        ElseIf SFBasedOn < 1 Then
            ButtonTooltip = "Selected troops have equipment that cannot be replaced. Try upgrading them."
        ElseIf DistributionUnit < 0 Then
            ButtonTooltip = "Selected troops have no supply HQ that can provide replacements."
        End If

        If ButtonTooltip.Length > 0 Then
            IO_AddText(ButtonTooltip, TempX, TempY, TempMaxWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            TempY += 40
            Exit Sub
        End If

        ' Both move predictions below leave their results in TempValue(0), so the layer is copied
        ' here and written back at the end of the routine.
        Dim MapCheck As New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For iCount1 As Integer = 0 To game.Data.MapObj(0).MapWidth
            For iCount2 As Integer = 0 To game.Data.MapObj(0).MapHeight

                MapCheck.Value(iCount1, iCount2) = game.EditObj.TempValue(0).Value(iCount1, iCount2)

            Next
        Next


        Dim LIS_Coordinates As New CoordList
        Dim HisMeters As Integer = game.Data.HistoricalUnitObj(LIS_MyHistoricalID).GiveHisVarValue(71)
        Dim HisTurns As Integer = game.Data.HistoricalUnitObj(LIS_MyHistoricalID).GiveHisVarValue(72)


        ' The prediction starts from the unit's hex with a budget of twice HisMeters over
        ' HisTurns. The loop that follows reads TempValue(0) as its result.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, HisTurns, 0, HisMeters * 2, game.Data.UnitObj(UnitNr).X, game.Data.UnitObj(UnitNr).Y, game.Data.UnitObj(UnitNr).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

        ' The unit's own hex is always a candidate pickup point, with weight 100.
        LIS_Coordinates.AddCoord(game.Data.UnitObj(UnitNr).X, game.Data.UnitObj(UnitNr).Y, 0, 0, 100)

        For iCount1 As Integer = 0 To game.Data.MapObj(0).MapWidth
            For iCount2 As Integer = 0 To game.Data.MapObj(0).MapHeight
                ' Only hexes with a positive predicted value are considered.
                If game.EditObj.TempValue(0).Value(iCount1, iCount2) > 0 Then

                    Dim TRN As Integer = game.EditObj.TempValue(0).Value(iCount1, iCount2)
                    Dim TempPercentage As Integer = 0
                    Dim TempNr As Integer = TempPercentage
                    Dim TempValue As Integer = 0
                    If TempNr <= HisMeters Then
                        TempValue = 100
                    ElseIf TempNr < HisMeters * 2 Then
                        TempValue = 100 - CInt((100 * (TempNr - HisMeters)) / HisMeters)
                    End If

                    ' A hex becomes a candidate only when its predicted value is no more than
                    ' HisMeters; hexes between HisMeters and twice HisMeters are not added.
                    If TRN <= HisMeters Then LIS_Coordinates.AddCoord(iCount1, iCount2, 0, 100, TempValue)

                End If
            Next
        Next

        ' The second prediction starts from the distribution HQ and runs after the candidate list
        ' is complete, so the unit-side values are no longer needed.
        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(DistributionUnit).X, game.Data.UnitObj(DistributionUnit).Y, game.Data.UnitObj(DistributionUnit).Map, -1, False, False, False, 0, 999, False, False, False, -1)

        Dim BestCityCoordinates As Coordinate = game.ProcessingObj.LIS_GetUnitBestCoordinate(LIS_Coordinates, 0, False, -1, -1)

        ' When the unit stands on the HQ's hex, that hex is the pickup point regardless of the
        ' computed pick.
        If UnitX = game.Data.UnitObj(DistributionUnit).X And UnitY = game.Data.UnitObj(DistributionUnit).Y Then
            BestCityCoordinates.x = UnitX
            BestCityCoordinates.y = UnitY
            BestCityCoordinates.onmap = True
        End If

        Dim LIS_LogisticCost As Integer = 0
        ' Capacity is the lowest point value along the route from the pickup point to the HQ. With
        ' no pickup point on the map it stays 0.
        If BestCityCoordinates.onmap = True Then LIS_LogisticCost = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(BestCityCoordinates.x, BestCityCoordinates.y, game.Data.UnitObj(DistributionUnit).X, game.Data.UnitObj(DistributionUnit).Y, True, 0, 1)

        ' A zero or negative result is clamped to 0, so any positive cost fails the comparison
        ' further down.
        If LIS_LogisticCost < 1 Then
            LIS_LogisticCost = 0
        End If

        Dim ChoiceLabelText As String = ""

        If CHOICE > 0 Then
            ChoiceLabelText = game.Data.SFTypeObj(game.Data.SFObj(CHOICE).Type).Name
            ButtonText = "Replace with: " & ChoiceLabelText
        Else
            ButtonText = "Replace with: None selected yet"
            ChoiceLabelText = "..."
        End If


        IO_AddText(ButtonText, TempX, TempY, TempMaxWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        TempY += 20
        ' TempY_people reserves a row under the choice label; the people name and cost text are
        ' drawn there later, once the donor loop has run.
        Dim TempY_people As Integer = TempY + 10
        TempY += 55


        ButtonText = "Replace how many?"

        IO_AddText(ButtonText, TempX, TempY, TempMaxWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        TempY += 20
        ' The slider label scales the shown value by the type's ratio. Ratio 1 or less shows
        ' "<value>x", up to 10 shows "<value>0x", and above 10 shows "<value>00x"; for example,
        ' slider 3 with ratio 10 reads "30x".
        If game.Data.SFTypeObj(SFType_Tr).Ratio <= 1 Then
            ButtonText = "<value>x " & game.Data.SFTypeObj(SFType_Tr).Name & " with " & ChoiceLabelText
        ElseIf game.Data.SFTypeObj(SFType_Tr).Ratio <= 10 Then
            ButtonText = "<value>0x " & game.Data.SFTypeObj(SFType_Tr).Name & " with " & ChoiceLabelText
        Else
            ButtonText = "<value>00x " & game.Data.SFTypeObj(SFType_Tr).Name & " with " & ChoiceLabelText
        End If

        ' The slider cannot exceed either side's quantity; own qty 8 with a donor qty of 5 gives a
        ' maximum of 5.
        Dim SliderMax As Integer = game.Data.SFObj(SFNr3).Qty
        If CHOICE > 0 AndAlso SliderMax > game.Data.SFObj(CHOICE).Qty Then SliderMax = game.Data.SFObj(CHOICE).Qty

        IO_AddSlider(ButtonText, "QTY", QTY, 0, SliderMax, TempX, TempY, 500, IO_ColNr.Black, IO_FontNr.Regular, EV_Popup)
        Dim TempY2 As Integer = TempY
        TempY += 50


        ' A shared SE_IO list is cleared and rebuilt on every render as the table source, with
        ' columns QTY, NAME and PEOPLE.
        Dim SLID_TempStr = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))


        With game.Data.StringListObj(SLID_TempStr)
            .Clear()

            .AddCol(0, "qty".ToUpper)
            .AddCol(1, "name".ToUpper)
            .AddCol(2, "people".ToUpper)

            .ColValueType(0) = NewEnums.LibVarValueType.Number
            .ColValueType(1) = NewEnums.LibVarValueType.Text
            .ColValueType(2) = NewEnums.LibVarValueType.Text
            .ColWidth(0) = 100
            .ColWidth(1) = 500
            .ColWidth(2) = 460
        End With
        proceed = True
        ' The player's original regime, read from SE_HUD18, is one of the accepted owners for
        ' donor people.
        Dim LIS_MyOriginalRegime As Integer = Val(game.Data.StringListObj(SLID_SE_HUD18).GetData(0, UserRegime, 2))


        For IO_Count2 As Integer = 0 To game.Data.UnitObj(DistributionUnit).SFCount
            Dim IO_Nr As Integer = game.Data.UnitObj(DistributionUnit).SFList(IO_Count2)

            Dim IO_Type As Integer = game.Data.SFObj(IO_Nr).Type
            Dim IO_MobilizationStyle As Integer = game.Data.SFTypeObj(IO_Type).Id

            Dim IO_People As Integer = game.Data.SFObj(IO_Nr).People

            Dim SFModelNr_IO As Integer = Val(game.Data.StringListObj(SLID_SE_HUD15).GetData(5, IO_MobilizationStyle, 0))
            Dim ModelID_IO As Integer = Val(game.Data.StringListObj(SLID_SE_HUD15).GetData(0, SFModelNr_IO, 1))

            ' A donor qualifies only when its people have tv1 between 1 and 9 and are owned (tv0)
            ' by the original regime or by Value.
            If IO_People > -1 AndAlso (game.Data.PeopleObj(IO_People).tv1 >= 1 And game.Data.PeopleObj(IO_People).tv1 <= 9 And (game.Data.PeopleObj(IO_People).tv0 = LIS_MyOriginalRegime Or game.Data.PeopleObj(IO_People).tv0 = Value)) Then
                ' A subformation of the very type being replaced is never offered as its own
                ' replacement.
                If IO_Type <> SFType_Tr Then

                    ' Donor and troop must share the same "based on" class, except that classes 1
                    ' and 71 are accepted for each other in either direction.
                    If CInt(Val(game.Data.StringListObj(SLID_SE_HUD12).GetData(0, ModelID_IO, 14))) = SFBasedOn Or (CInt(Val(game.Data.StringListObj(SLID_SE_HUD12).GetData(0, ModelID_IO, 14))) = 71 And SFBasedOn = 1) Or (CInt(Val(game.Data.StringListObj(SLID_SE_HUD12).GetData(0, ModelID_IO, 14))) = 1 And SFBasedOn = 71) Then
                        Dim PVName As String = game.Data.PeopleObj(IO_People).Name
                        With game.Data.StringListObj(SLID_TempStr)
                            ' The table shows men rather than subformation count: qty 4 with ratio
                            ' 10 is listed as 40.
                            .AddRowWithData((game.Data.SFObj(IO_Nr).Qty * game.Data.SFTypeObj(IO_Type).Ratio).ToString, game.Data.SFTypeObj(IO_Type).Name, PVName)
                            ' The row just added is addressed through .Length. Each cell's
                            ' text#event#key#value description makes a click re-run EV_Popup with
                            ' CHOICE set to this donor.
                            .TempDesc(.Length, 0) = "Click to select replacements#" & EV_Popup.ToString & "#CHOICE#" & IO_Nr.ToString

                            .TempDesc(.Length, 1) = "Click to select replacements#" & EV_Popup.ToString & "#CHOICE#" & IO_Nr.ToString
                            .TempDesc(.Length, 2) = "Click to select replacements#" & EV_Popup.ToString & "#CHOICE#" & IO_Nr.ToString

                            ' The people name is drawn only for the donor that is currently
                            ' selected, on the row reserved earlier.
                            If IO_Nr = CHOICE Then
                                Dim TempTempXX As Integer = 50
                                TempTempXX += IO_AddTextAndReturnWidth("People: " & PVName, TempTempXX, TempY_people - 5, 600, IO_ColNr.Black, IO_FontNr.Regular)
                                TempTempXX += 20
                            End If
                        End With
                    End If
                End If
            End If


        Next
        Dim ButtonStyle_Test As Integer = 350
        TempY += 10
        ' The table gets a fixed 350-pixel height, and the cursor moves past it plus a 30-pixel
        ' gap.
        IO_AddTable(SLID_TempStr, 50, TempY, 1060, ButtonStyle_Test, 40)
        TempY += ButtonStyle_Test + 30


        ButtonDone = True
        If CHOICE > 0 Then
            ' The cost counts both sides' Weight2 per unit replaced; for example, weights 3 and 2
            ' with QTY 4 give (3+2)*4 = 20.
            Dim RepCost As Integer = game.Data.SFTypeObj(game.Data.SFObj(CHOICE).Type).Weight2 * QTY
            RepCost = RepCost + game.Data.SFTypeObj(game.Data.SFObj(SFNr3).Type).Weight2 * QTY

            ' A pickup point on the HQ's own hex costs nothing.
            If BestCityCoordinates.x = game.Data.UnitObj(DistributionUnit).X And BestCityCoordinates.y = game.Data.UnitObj(DistributionUnit).Y Then RepCost = 0
            ' A cost above the route capacity leaves the REPLACE button disabled.
            If RepCost > LIS_LogisticCost Then ButtonDone = False


            Dim CostTextX As Integer = 50
            TempY_people += 20
            CostTextX += IO_AddTextAndReturnWidth("Logistical Cost: " & RepCost.ToString & "/" & LIS_LogisticCost.ToString, CostTextX, TempY_people, 800, IO_ColNr.Black, IO_FontNr.Regular)
            CostTextX += 50
            ' With no pickup point on the map, a message replaces the coordinates.
            If BestCityCoordinates.onmap = True Then
                CostTextX += IO_AddTextAndReturnWidth("Pickup Point: " & BestCityCoordinates.x.ToString & "," & BestCityCoordinates.y.ToString, CostTextX, TempY_people, 800, IO_ColNr.Black, IO_FontNr.Regular)
            Else
                CostTextX += IO_AddTextAndReturnWidth("No Pickup Point found, No connection with SHQ possible", CostTextX, TempY_people, 800, IO_ColNr.Black, IO_FontNr.Regular)
            End If
        End If

        ' Style 1 is used for every blocking case: no donor chosen, a failed check, cost over
        ' capacity, or a quantity below 1.
        ButtonStyle = 0
        If CHOICE < 1 Then ButtonStyle = 1
        If proceed = False Then ButtonStyle = 1
        If ButtonDone = False Then ButtonStyle = 1
        If QTY < 1 Then ButtonStyle = 1


        ' REPLACE sits beside the slider row (TempY2) and passes the chosen donor as CHOICE to
        ' EV_Replace.
        IO_AddButton("REPLACE", TempX + 550, TempY2, 150, "CHOICE", CHOICE, ButtonStyle, "Click to start the specified Replacement", EV_Replace, 0)
        ' Cancel resets CHOICE to 0 and passes event -1 instead of a popup event.
        IO_AddButton("Cancel", TempX, TempY, 120, "CHOICE", 0, 0, "Abort recruitment", -1, 0)


        ' Writes the snapshot back into TempValue(0), undoing what both move predictions wrote
        ' there.
        For iCount1 As Integer = 0 To game.Data.MapObj(0).MapWidth
            For iCount2 As Integer = 0 To game.Data.MapObj(0).MapHeight

                game.EditObj.TempValue(0).Value(iCount1, iCount2) = MapCheck.Value(iCount1, iCount2)

            Next
        Next

    End Sub


End Class
