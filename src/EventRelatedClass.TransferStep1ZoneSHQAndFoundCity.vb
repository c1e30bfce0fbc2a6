' Builds and answers the popups for moving stock between SHQs and zones, for changing a zone's SHQ
' and for founding a makeshift zone, all through the shared IO_ helpers and UDS keys. Each popup
' sets POPUP, clears the IO list and adds hidden keys, flags, sliders and buttons; a later call
' reads those values back through CheckUDSKey. The transfer popup writes its source, target and
' zones back as hidden keys under the names it reads at the top, so a redraw rebuilds the same
' trajectory. Around its path prediction it copies the editor's TempValue and TempCameFrom grids
' aside and restores them afterwards. The zone SHQ popup passes its zone on through the hidden
' ZONE key, and the makeshift popup stores X and Y in the SE_Present list that
' Hardcoded_Gui_FoundCity_Commence reads. Both Commence methods act only on a CHOICE above 0 and
' reset UDSinputCounter on every path.
Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_Transfer_Step1(ByVal feedback As Integer)
        'Transfer Step 1 - Tell player what happened, hide this choice.
        'Turns on Popup Mode
        Dim IOListNr As Integer
        Dim PresentListNr As Integer
        Dim DataList As String = "SE_Data"
        Dim MapListNr As Integer
        Dim TransportSizeWeightList As Integer
        Dim TransportWeight As Integer
        Dim AirBridgeMode As Integer
        Dim FromZone As Integer
        Dim ItemID As Integer
        Dim ItemFileNr As Integer
        Dim ItemType As Integer
        Dim ItemTitle As String
        Dim PaxUnitsMax As Integer
        Dim SFTypeNr As Integer
        Dim TransportSizeTitle As String
        Dim PeopleNr As Integer
        Dim FromSHQ As Integer
        Dim ToSHQ As Integer
        Dim ToZone As Integer
        Dim ButtonTXT As String
        Dim PopupTXT As String
        Dim MaxWidth As Integer
        Dim XPos As Integer
        Dim YPos As Integer
        Dim ButtonTarget As Integer
        Dim LocationNr As Integer
        Dim PresentNr As Integer
        Dim i As Integer
        Dim InstalationsWithAirBridges As Integer
        Dim AirBridgeLevel As Integer
        Dim NavyConnect As Integer
        Dim SFID As Integer
        Dim SFNr As Integer
        Dim SFQty As Integer
        Dim RegimeNr As Integer
        Dim PaxWeight As Integer
        Dim FlagPresentNr As Integer
        Dim NoLogisticalCost As Boolean
        Dim Lis_DestinationX As Integer
        Dim Lis_DestinationY As Integer
        Dim ZoneSHQLocationNr As Integer
        Dim ZoneSHQLocationY As Integer
        Dim ZoneSHQLoc As Integer
        Dim DestinationXCoordinate As Integer
        Dim DestinationYCoordinate As Integer
        Dim LocligisticCostPerPop As Integer
        Dim PredictionValue As MapMatrix2
        Dim PredictionCameFrom As MapMatrix2Coordinate

        IOListNr = CheckStringlistID("SE_IO", 158, 0, 0)
        PresentListNr = CheckStringlistID("SE_Present", 165, 0, 0)
        PresentNr = game.HandyFunctionsObj.GetStringListByID(PresentListNr)
        ' MapListNr is the zone table: rows are looked up by zone number, column 6 gives the
        ' zone's SHQ location ID and column 7 its name.
        MapListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 123, 0, 0))
        TransportSizeWeightList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 160, 0, 0))
        ' PaxWeight is the item table used below: looked up by item ID, column 1 gives the title
        ' and column 3 the logistical weight of one unit.
        PaxWeight = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 149, 0, 0))
        RegimeNr = game.Data.RegimeObj(game.Data.Turn).id

        ' QUIT is set to 1 by the Cancel button at the end; when it is above 0 the method clears
        ' the popup and returns before drawing anything.
        ButtonTarget = Val(CheckUDSKey("QUIT", "", 0, 0))
        FromSHQ = Val(CheckUDSKey("SOURCESHQ", "", 0, 0))
        ToSHQ = Val(CheckUDSKey("TARGETSHQ", "", 0, 0))
        FromZone = Val(CheckUDSKey("FROMZONE", "", 0, 0))
        ToZone = Val(CheckUDSKey("TOZONE", "", 0, 0))
        ' AIRBRIDGE_MODE is written by the flag drawn further down and is passed into the
        ' prediction as AirBridgeMode = 1; a negative value counts as 0.
        AirBridgeMode = Val(CheckUDSKey("AIRBRIDGE_MODE", "", 0, 0))
        If AirBridgeMode < 0 Then AirBridgeMode = 0
        ' PresentListNr is reassigned here to the event used by the Transfer and Cancel buttons,
        ' replacing the value set above; FlagPresentNr is the event for the air-bridge flag.
        PresentListNr = CheckGetEventByLib("SE_Present", 591, 0, 0)
        FlagPresentNr = CheckGetEventByLib("SE_Present", 590, 0, 0)

        Dim DestinationLabel As String

        DestinationLabel = "?"
        ' FromZone is checked first, so when both zone keys are above 0 the label and SHQ location
        ' come from FromZone. With neither set the label stays "?" and LocationNr stays 0, which
        ' leaves the zone location values at -1.
        If FromZone > 0 Then
            DestinationLabel = game.Data.StringListObj(MapListNr).GetData(0, FromZone, 7) 'Get Zone Name
            LocationNr = Val(game.Data.StringListObj(MapListNr).GetData(0, FromZone, 6)) 'Get SHQ ID
        ElseIf ToZone > 0 Then
            DestinationLabel = game.Data.StringListObj(MapListNr).GetData(0, ToZone, 7) 'Get Zone Name
            LocationNr = Val(game.Data.StringListObj(MapListNr).GetData(0, ToZone, 6)) 'Get SHQ ID
        End If

        ZoneSHQLoc = -1
        ZoneSHQLocationNr = -1
        ZoneSHQLocationY = -1
        ' ZoneSHQLocationNr receives the location's X and ZoneSHQLocationY its Y; together they
        ' are the trajectory end when no target SHQ is set.
        If LocationNr > 0 Then
            ZoneSHQLoc = game.HandyFunctionsObj.GetLocationByID(LocationNr)
            ZoneSHQLocationNr = game.Data.LocObj(ZoneSHQLoc).X
            ZoneSHQLocationY = game.Data.LocObj(ZoneSHQLoc).Y
        End If

        i = 0

        Dim FoundLIS As Boolean

        FoundLIS = False
        FoundLIS = True

        ' The shared TempValue and TempCameFrom grids of map 0 are copied into local matrices
        ' before the prediction runs and written back after the reads below. Both loops run from 0
        ' to width and from 0 to height inclusive.
        PredictionValue = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        PredictionCameFrom = New MapMatrix2Coordinate(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For DestinationXCoordinate = 0 To game.Data.MapObj(0).MapWidth
            For DestinationYCoordinate = 0 To game.Data.MapObj(0).MapHeight
                PredictionValue.Value(DestinationXCoordinate, DestinationYCoordinate) = game.EditObj.TempValue(0).Value(DestinationXCoordinate, DestinationYCoordinate)
                PredictionCameFrom.Value(DestinationXCoordinate, DestinationYCoordinate) = game.EditObj.TempCameFrom(0).Value(DestinationXCoordinate, DestinationYCoordinate)
            Next
        Next

        ' The path is predicted from the source SHQ's hex. With air enabled, the air argument is
        ' True and the argument after 999 carries AirBridgeMode = 1; without air both stay False.
        If game.EventRelatedObj.Helper_AirEnabled() = True Then
            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(FromSHQ).X, game.Data.UnitObj(FromSHQ).Y, game.Data.UnitObj(FromSHQ).Map, -1, False, False, True, 0, 999, (AirBridgeMode = 1), False, False, -1)
        Else
            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(FromSHQ).X, game.Data.UnitObj(FromSHQ).Y, game.Data.UnitObj(FromSHQ).Map, -1, False, False, False, 0, 999, False, False, False, -1)
        End If

        ' With a target SHQ the trajectory ends at that unit's hex; otherwise it ends at the zone
        ' SHQ location found above, which is -1,-1 when no zone was given.
        If ToSHQ > 0 Then
            Lis_DestinationX = game.Data.UnitObj(ToSHQ).X
            Lis_DestinationY = game.Data.UnitObj(ToSHQ).Y
        Else
            Lis_DestinationX = ZoneSHQLocationNr
            Lis_DestinationY = ZoneSHQLocationY
        End If


        ' Both calls trace the same trajectory with a different mode argument: i takes mode 0 and
        ' limits sub-formations and items 9 and 12, while LocligisticCostPerPop takes mode 4,
        ' limits every other item and is shown as the Bulk Items figure.
        i = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(Lis_DestinationX, Lis_DestinationY, game.Data.UnitObj(FromSHQ).X, game.Data.UnitObj(FromSHQ).Y, True, 0, 1)
        LocligisticCostPerPop = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(Lis_DestinationX, Lis_DestinationY, game.Data.UnitObj(FromSHQ).X, game.Data.UnitObj(FromSHQ).Y, True, 4, 1)

        ' A negative i is clamped to 0, which later selects the "Could not find a Logistical
        ' connection." text and hides all stock.
        If i < 0 Then i = 0
        InstalationsWithAirBridges = 0
        LocationNr = 0
        NavyConnect = 0
        ' These reads happen between the prediction and the restore. At the destination hex, data2
        ' of TempCameFrom is shown as the largest troop-type size an air bridge allows, and
        ' penalty as the expected damage percentage; LocationNr is reused to hold that percentage.
        If game.EventRelatedObj.Helper_AirEnabled() = True Then
            InstalationsWithAirBridges = game.EditObj.TempCameFrom(0).Value(Lis_DestinationX, Lis_DestinationY).data2
            LocationNr = game.EditObj.TempCameFrom(0).Value(Lis_DestinationX, Lis_DestinationY).penalty 'Amount of Damage
        End If
        If game.EventRelatedObj.Helper_NavyEnabled() = True Then
            ' NavyConnect only records whether the trajectory crosses a sea hex; below, it raises
            ' zero-weight items to a weight of 1.
            If game.ProcessingObj.LIS_HasSeaHexOnTrajectory(Lis_DestinationX, Lis_DestinationY, game.Data.UnitObj(FromSHQ).X, game.Data.UnitObj(FromSHQ).Y, False) = True Then
                NavyConnect = 1
            End If
        End If

        ' Writes back the grids saved before the prediction, so TempValue and TempCameFrom hold
        ' their earlier values again once this method goes on.
        For DestinationXCoordinate = 0 To game.Data.MapObj(0).MapWidth
            For DestinationYCoordinate = 0 To game.Data.MapObj(0).MapHeight
                game.EditObj.TempValue(0).Value(DestinationXCoordinate, DestinationYCoordinate) = PredictionValue.Value(DestinationXCoordinate, DestinationYCoordinate)
                game.EditObj.TempCameFrom(0).Value(DestinationXCoordinate, DestinationYCoordinate) = PredictionCameFrom.Value(DestinationXCoordinate, DestinationYCoordinate)
            Next
        Next

        'Check if LogisticPts are unlimited because own Territory
        NoLogisticalCost = False
        ' When source and destination are the same hex, i becomes 999999 and the air-bridge,
        ' damage and sea effects are cleared. Items and sub-formations also get weight 0 in this
        ' case further down.
        If Lis_DestinationX = game.Data.UnitObj(FromSHQ).X And Lis_DestinationY = game.Data.UnitObj(FromSHQ).Y Then
            NoLogisticalCost = True
            i = 999999
            InstalationsWithAirBridges = 0 'No Airbridging
            LocationNr = 0 'No damage
            NavyConnect = 0 'No need for a NavyHex
        End If

        XPos = 50
        YPos = 0
        MaxWidth = 1100

        ' Popup mode is switched on and the IO list emptied before the QUIT check, so the Cancel
        ' path also ends with an empty IO list.
        SetUDSKey("POPUP", 1)
        IO_AddClear()

        If ButtonTarget > 0 Then Exit Sub 'Flag Close

        ' Source, target and zones are stored as hidden keys under the names read at the top, so a
        ' redraw, for example after toggling the air-bridge flag, rebuilds the same transfer.
        IO_AddHidden("SOURCESHQ", FromSHQ)
        IO_AddHidden("TARGETSHQ", ToSHQ)
        IO_AddHidden("FROMZONE", FromZone)
        IO_AddHidden("TOZONE", ToZone)

        YPos += 35
        ' Title order: the target SHQ comes first, then ToZone, then FromZone. With none of them
        ' set, no title is drawn.
        If ToSHQ > 0 Then
            IO_AddText("Transfer from " + game.Data.UnitObj(FromSHQ).Name + " to " + game.Data.UnitObj(ToSHQ).Name, XPos - 5, YPos, MaxWidth - 200, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        ElseIf ToZone > 0 Then
            IO_AddText("Transfer from " + game.Data.UnitObj(FromSHQ).Name + " to " + DestinationLabel, XPos - 5, YPos, MaxWidth - 200, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        ElseIf FromZone > 0 Then
            IO_AddText("Transfer from " + DestinationLabel + " to " + game.Data.UnitObj(FromSHQ).Name, XPos - 5, YPos, MaxWidth - 200, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        End If

        ' The flag is offered only when the route uses an air bridge and air is enabled. It writes
        ' AIRBRIDGE_MODE and starts checked when that key is 1.
        If InstalationsWithAirBridges > 0 And game.EventRelatedObj.Helper_AirEnabled() = True Then
            AirBridgeLevel = 0
            If AirBridgeMode = 1 Then AirBridgeLevel = 1
            IO_AddFlag(MaxWidth - 200, YPos, "If flagged we are using the Air Bridge(s) that support transporting the highest Size of Trooptypes.", "AIRBRIDGE_MODE", 1, 0, AirBridgeLevel, 1, FlagPresentNr)
            IO_AddText("Best Size connect", MaxWidth - 160, YPos, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

        YPos += 40
        ' Example: i = 40 and a bulk figure of 120 on a route with a size-2 bridge and 10 damage
        ' gives the points sentence, the size-2 note, the overseas note (120 > 40) and "10% of
        ' Damage". For a same-hex transfer the first sentence is replaced by the unlimited text.
        If i >= 1 Then
            PopupTXT = "Logistical Pts available on trajectory: " + i.ToString + " Pts. (For Bulk Items: " + LocligisticCostPerPop.ToString + " Pts)" 'Add current Calculation of possible Connection
            If NoLogisticalCost = True Then
                PopupTXT = "Unlimited Logistical Points available because transfer to own Hex."
            End If
            If InstalationsWithAirBridges > 0 Then
                PopupTXT += " Air Bridge involved and maximum Trooptype transfer Size is " + InstalationsWithAirBridges.ToString + "."
            End If
            If LocligisticCostPerPop > i Then
                PopupTXT += " More Logistical Pts available for Item transfer as part of trajectory is overseas."
            End If
            If LocationNr > 0 Then
                PopupTXT += " " + LocationNr.ToString + "% of Damage to any transfer is to be expected."
            End If

            YPos += IO_AddTextAndReturnHeight(PopupTXT, XPos, YPos, MaxWidth, IO_ColNr.Black, IO_FontNr.Regular)
        Else
            YPos += IO_AddTextAndReturnHeight("Could not find a Logistical connection.", XPos, YPos, MaxWidth, IO_ColNr.Black, IO_FontNr.Regular)
        End If

        YPos += 10
        ' Stock is listed only when at least 1 point is available.
        If i >= 1 Then
            YPos += 30

            'Screen Only shifts People that the Player is allowed to see. No detecting of hidden stuff allowed here.
            Dim QtyOfItems As Integer
            Dim ItemFileNrWeight As Integer
            ' The source is the SHQ unit whenever a target SHQ or target zone is set; otherwise it
            ' is the stock of the zone SHQ location, which then must have been found from
            ' FromZone.
            QtyOfItems = 0

            'Get StockQty
            If ToSHQ > 0 Or ToZone > 0 Then
                'Then Source must be Unit
                QtyOfItems = game.Data.UnitObj(FromSHQ).items.list.Counter
            Else
                'Then we have zone to zone
                QtyOfItems = game.Data.LocObj(ZoneSHQLoc).items.list.Counter
            End If

            ' The loop runs from 0 to Counter inclusive. For each entry, Id is the item ID and the
            ' Weight field holds the quantity in stock, which is why that field lands in ItemType.
            For ItemFileNr = 0 To QtyOfItems
                ItemID = 0
                ItemType = 0
                If ToSHQ > 0 Or ToZone > 0 Then
                    'Then Source must be Unit
                    ItemID = game.Data.UnitObj(FromSHQ).items.list.Id(ItemFileNr)
                    ItemType = game.Data.UnitObj(FromSHQ).items.list.Weight(ItemFileNr)
                Else
                    'Then we have zone to zone
                    ItemID = game.Data.LocObj(ZoneSHQLoc).items.list.Id(ItemFileNr)
                    ItemType = game.Data.LocObj(ZoneSHQLoc).items.list.Weight(ItemFileNr)
                End If
                ' A zero weight is raised to 1 on routes with an air bridge or a sea hex. The
                ' same-hex check comes last, so it sets every weight to 0 even after that minimum.
                ItemFileNrWeight = Val(game.Data.StringListObj(PaxWeight).GetData(0, ItemID, 3))
                If ItemFileNrWeight < 1 And InstalationsWithAirBridges > 0 Then
                    ItemFileNrWeight = 1 'Min 1 in order not do count as 0, because it will then count as 999 as "overflow from expansion". 
                End If
                If ItemFileNrWeight < 1 And NavyConnect > 0 Then
                    ItemFileNrWeight = 1 'Min 1 in order not do count as 0, because it will then count as 999 as "overflow from expansion". 
                End If
                If game.Data.UnitObj(FromSHQ).X = Lis_DestinationX And game.Data.UnitObj(FromSHQ).Y = Lis_DestinationY Then
                    ItemFileNrWeight = 0
                End If

                ItemTitle = game.Data.StringListObj(PaxWeight).GetData(0, ItemID, 1)
                If ItemType > 0 Then
                    'Present Only Items
                    If InStr(ItemTitle, "Max", CompareMethod.Binary) <= 0 Then
                        PaxUnitsMax = ItemType
                        ' Items 9 and 12 are counted in hundreds: a stored quantity of 5 is shown
                        ' as 500, and their slider label reads "<value>00", while the slider
                        ' maximum is based on the stored quantity.
                        If ItemID = 9 Or ItemID = 12 Then PaxUnitsMax = PaxUnitsMax * 100
                        ButtonTXT = PaxUnitsMax.ToString + " " + ItemTitle + " available."

                        IO_AddText(ButtonTXT, XPos + 750 + 27, YPos + 25, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        ButtonTarget = game.EventRelatedObj.GetEventPicSlotFor(ItemID, "", "")
                        IO_AddEventPic(XPos + 750, YPos + 30, 32, ButtonTarget)

                        ButtonTXT = "Weight: " + ItemFileNrWeight.ToString
                        If ItemFileNrWeight <= 0 Then ButtonTXT = "Zero Weight"


                        ' The slider maximum is capped by the points available: items 9 and 12
                        ' against i, every other item against the bulk figure. Example: weight 3,
                        ' 50 in stock and a bulk figure of 120 give 150 > 120, so the maximum
                        ' becomes Floor(120 / 3) = 40. For items 9 and 12 a weight of 0 never
                        ' triggers the cap, because i is at least 1 here.
                        If ItemID = 9 Or ItemID = 12 Then
                            If ItemFileNrWeight * ItemType > i Then
                                ItemType = Math.Floor(i / ItemFileNrWeight)
                            End If
                        Else
                            If ItemFileNrWeight * ItemType > LocligisticCostPerPop Then
                                ItemType = Math.Floor(LocligisticCostPerPop / ItemFileNrWeight)
                            End If
                        End If

                        IO_AddText(ButtonTXT, XPos + 760, YPos + 25 + 18, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        YPos += 25

                        ' The slider text embeds the slider placeholder times this item's weight;
                        ' a same-hex transfer replaces it with a zero-cost text.
                        PopupTXT = "[[<value>*" + ItemFileNrWeight.ToString + "]] Logistical Points"
                        If NoLogisticalCost = True Then PopupTXT = " for 0 Logistical Points"

                        ' The Transfer button and slider appear only when one unit's weight is
                        ' within i, even for items whose cap came from the bulk figure. The button
                        ' writes ITEMCHOICE with the item ID, and the slider writes ITEMSLIDER_
                        ' followed by that ID.
                        If ItemFileNrWeight <= i Then
                            IO_AddButton("Transfer", XPos + 600, YPos + 5, 130, "ITEMCHOICE", ItemID, 0, "Transfer " + ItemTitle, PresentListNr, 0)
                            If ItemID = 9 Or ItemID = 12 Then
                                IO_AddSlider("Transfer <value>00 " + ItemTitle + " for " + PopupTXT, "ITEMSLIDER_" + ItemID.ToString, 0, 0, ItemType, XPos, YPos, 580, IO_ColNr.Black, IO_FontNr.Regular, 0)
                            Else
                                IO_AddSlider("Transfer <value> " + ItemTitle + " for " + PopupTXT, "ITEMSLIDER_" + ItemID.ToString, 0, 0, ItemType, XPos, YPos, 580, IO_ColNr.Black, IO_FontNr.Regular, 0)
                            End If
                        End If
                        YPos += 32
                    End If
                End If
            Next


            ' Sub-formations are offered only for a transfer to another SHQ, never for a transfer
            ' to or from a zone.
            If ToSHQ > 0 Then
                For SFNr = 0 To game.Data.UnitObj(FromSHQ).SFCount
                    SFID = game.Data.UnitObj(FromSHQ).SFList(SFNr)
                    SFQty = game.Data.SFObj(SFID).Qty
                    SFTypeNr = game.Data.SFObj(SFID).Type
                    PeopleNr = game.Data.SFObj(SFID).People
                    ' Example: 12 of a type with Weight2 = 5 and i = 40 give 60 > 40, so the
                    ' slider maximum becomes Floor(40 / 5) = 8. A same-hex transfer sets the
                    ' weight to 0, so the cap does not apply.
                    TransportWeight = Val(game.Data.SFTypeObj(SFTypeNr).Weight2)
                    If game.Data.UnitObj(FromSHQ).X = Lis_DestinationX And game.Data.UnitObj(FromSHQ).Y = Lis_DestinationY Then
                        TransportWeight = 0
                    End If

                    TransportSizeTitle = game.Data.SFTypeObj(SFTypeNr).Name
                    If SFQty > 0 Then
                        PopupTXT = SFQty.ToString + " " + TransportSizeTitle + " (" + game.Data.PeopleObj(PeopleNr).Name + ")."
                        If TransportWeight <= 0 Then
                            PopupTXT += vbCrLf + "Zero Weight"
                        Else
                            PopupTXT += vbCrLf + "Weight: " + TransportWeight.ToString
                        End If

                        If TransportWeight * SFQty > i Then
                            SFQty = Math.Floor(i / TransportWeight)
                        End If

                        IO_AddText(PopupTXT, XPos + 750, YPos + 25, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        YPos += 25

                        ' Besides fitting within i, a type passes the air-bridge test when no
                        ' bridge is used, when the bridge value is 999 or more, or when
                        ' SFTypeVar(22) is at most the bridge size. With a size-2 bridge, a type
                        ' whose variable 22 is 3 is listed without a button or slider.
                        If TransportWeight <= i And (InstalationsWithAirBridges < 1 Or InstalationsWithAirBridges >= 999 Or game.Data.SFTypeObj(SFTypeNr).SFTypeVar(22) <= InstalationsWithAirBridges) Then
                            IO_AddButton("Transfer", XPos + 600, YPos + 5, 130, "SFCHOICE", SFID, 0, "Transfer " + TransportSizeTitle, PresentListNr, 0)

                            PopupTXT = "[[<value>*" + TransportWeight.ToString + "]] Logistical Points"
                            If NoLogisticalCost = True Then PopupTXT = " for 0 Logistical Points"
                            IO_AddSlider("Transfer <value> " + TransportSizeTitle + " for " + PopupTXT, "SFSLIDER_" + SFID.ToString, 0, 0, SFQty, XPos, YPos, 580, IO_ColNr.Black, IO_FontNr.Regular, 0)
                        End If
                        ' Every listed entry moves YPos down by 25 for its text and by 32 after
                        ' it, whether or not a button was added.
                        YPos += 32
                    End If
                Next
            End If
        End If

        YPos += 40

        ' Cancel writes QUIT = 1, which makes the next call return right after clearing the popup.
        PresentListNr = CheckGetEventByLib("SE_Present", 591, 0, 0)
        IO_AddButton("Cancel", XPos, YPos, 120, "QUIT", 1, 0, "Stop trying to transfer stuff", PresentListNr, 0)

    End Sub

    Public Sub Hardcoded_Gui_ZoneSHQ_Popup(ByVal feedback As Integer)
        'Uses ZoneNr to figure out the zone in question and all it's details
        Dim IOListNr As Integer
        Dim DataList As String = "SE_Data"
        Dim PresentListNr As Integer    'SE_Present
        Dim ZoneSHQLocationNr As Integer
        Dim LocationNr As Integer 'Each Location has a Location Number
        Dim LocationsListNr As Integer
        Dim ZoneNr As Integer
        Dim ZoneSHQLoc As Integer
        Dim PopupTXT As String
        Dim ButtonType As Integer
        Dim ButtonTarget As Integer
        Dim CurrentSHQ As Integer
        Dim QtySHQ As Integer
        Dim SHQList As SimpleList
        Dim SHQ_UnitNr As Integer
        Dim SHQ_HistNr As Integer
        Dim SHQ_HisVar As Integer
        Dim PeopleID As Integer
        Dim PeopleTitle As String
        Dim PeopleTXT As String
        Dim maxwidth As Integer
        Dim xoffset As Integer
        Dim yoffset As Integer
        Dim ZoneSHQLocation As Integer
        Dim MapListNr As Integer

        IOListNr = CheckStringlistID("SE_IO", 158, 0, 0)
        PresentListNr = CheckStringlistID("SE_Present", 165, 0, 0)
        MapListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 123, 0, 0))
        LocationsListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 160, 0, 0))

        ' The zone comes from the "Zones" hex variable at the selected hex; its row in the zone
        ' table gives the SHQ location ID in column 6.
        ZoneNr = CheckLibVarHex(game.SelectX, game.SelectY, DataList, "Zones")
        ZoneSHQLocationNr = game.SelectX
        ZoneSHQLocation = game.SelectY

        'Get Current SHQ
        ZoneSHQLoc = Val(game.Data.StringListObj(MapListNr).GetData(0, ZoneNr, 6)) 'Get SHQ ID
        ' CurrentSHQ is the HQ of that location. A negative location result leaves it at -1, which
        ' matches no unit, so then every listed SHQ counts as an alternative.
        LocationNr = game.HandyFunctionsObj.GetLocationByID(ZoneSHQLoc)
        CurrentSHQ = -1
        If LocationNr > -1 Then CurrentSHQ = game.Data.LocObj(LocationNr).HQ

        'Find all available SHQ's
        QtySHQ = 0
        SHQList = New SimpleList
        ' UnitCounter is the last unit index. A unit qualifies when it belongs to the regime whose
        ' turn it is, has PreDef -1, is an HQ, and has a historical entry whose GiveHisVarValue(1)
        ' is above -1 and whose type is SHQ. QtySHQ counts only the qualifying units that are not
        ' the current SHQ.
        For SHQ_UnitNr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(SHQ_UnitNr).Regime = game.Data.Turn And game.Data.UnitObj(SHQ_UnitNr).PreDef = -1 And game.Data.UnitObj(SHQ_UnitNr).IsHQ = True Then
                SHQ_HistNr = game.Data.UnitObj(SHQ_UnitNr).Historical
                If SHQ_HistNr > -1 Then
                    SHQ_HisVar = game.Data.HistoricalUnitObj(SHQ_HistNr).GiveHisVarValue(1)
                    If SHQ_HisVar > -1 Then
                        If game.Data.HistoricalUnitObj(SHQ_HistNr).Type = tHistUnitType.SHQ Then
                            'That SHQ exists, is owned by my regime, is active, has a hist nr and is a regular SHQ. Let's add it's details to the List.
                            SHQList.Add(SHQ_UnitNr, 1, 0, 0, 0, 0, 0, True, False)

                            If SHQ_UnitNr <> CurrentSHQ Then QtySHQ += 1

                        End If
                    End If
                End If
            End If
        Next

        SetUDSKey("POPUP", 1)
        IO_AddClear()
        ' ZONE is read back by Hardcoded_Gui_ZoneSHQ_Commence to know which zone's location gets
        ' the new HQ.
        IO_AddHidden("ZONE", ZoneNr)


        xoffset = 50
        yoffset = 40
        maxwidth = 1000

        ' Every SHQ button uses event 572 from SE_Present; the Cancel button below uses event 509.
        ButtonType = CheckGetEventByLib("SE_Present", 572, 0, 0)

        PopupTXT = "Change Zone SHQ"
        IO_AddText(PopupTXT, xoffset, yoffset, maxwidth, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)

        yoffset += 45
        IO_AddSpacer()

        'If no other SHQ is available to be used for this, state that.
        If SHQList.Counter = -1 Then
            PopupTXT = "There is no SHQ in range of the selected hex. "
            IO_AddText(PopupTXT, xoffset, yoffset, maxwidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            yoffset += 35
            IO_AddSpacer()
        Else

            ' When the only qualifying SHQ is already the current one, QtySHQ is 0 and the text
            ' says no change is possible, but that SHQ is still listed.
            If QtySHQ > 0 Then
                PopupTXT = "Please select the SHQ this Zone will belong to."
            Else

                PopupTXT = "There is no other SHQ you can change this Zone to. "
            End If
            IO_AddText(PopupTXT, xoffset, yoffset, maxwidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


            yoffset += 35
            IO_AddSpacer()

            For SHQ_UnitNr = 0 To SHQList.Counter
                PeopleID = SHQList.Id(SHQ_UnitNr)
                PeopleTitle = game.Data.UnitObj(PeopleID).Name
                PeopleTXT = "Select this SHQ as the new Zone SHQ"
                ButtonTarget = 0
                ' Each button writes CHOICE as its unit number. The current SHQ's button also
                ' passes 1 in the argument after that number and carries a tooltip saying it is
                ' already assigned.
                If CurrentSHQ = SHQList.Id(SHQ_UnitNr) Then
                    ButtonTarget = 1
                    PeopleTXT = "Is already the SHQ of this."
                End If

                IO_AddButton("SET to " + PeopleTitle, xoffset, yoffset, 700, "CHOICE", PeopleID, ButtonTarget, PeopleTXT, ButtonType, 0)
                yoffset += 45
            Next
        End If

        ButtonType = CheckGetEventByLib("SE_Present", 509, 0, 0)

        ' Cancel writes CHOICE 0, which Hardcoded_Gui_ZoneSHQ_Commence treats as no change.
        IO_AddButton("Cancel", xoffset, yoffset, 100, "CHOICE", 0, 0, "Abort assigning new SHQ", ButtonType, 0)

    End Sub

    Public Sub Hardcoded_Gui_ZoneSHQ_Commence(ByVal feedback As Integer)
        Dim ChoiceNr As Integer
        Dim DataList As String = "SE_Data"
        Dim Message As String
        Dim IOListNr As Integer
        Dim PresentListNr As Integer
        Dim PresentNr As Integer
        Dim CharacterNr As Integer
        Dim SHQNr As Integer
        Dim TempStringListNr As Integer
        Dim LocationsListNr As Integer
        Dim PeopleTitle As String
        Dim PeopleTitle2 As String
        Dim PeopleTitle3 As String
        Dim TempStr As String
        Dim xoffset As Integer
        Dim yoffset As Integer
        Dim maxwidth As Integer
        Dim ZoneName As String
        Dim ZoneSHQ_LocNr As Integer
        Dim ZoneSHQ As Integer
        Dim ZoneNr As Integer
        Dim ZoneSHQLoc As Integer
        Dim MapListNr As Integer

        IOListNr = CheckStringlistID("SE_IO", 158, 0, 0)
        PresentListNr = CheckStringlistID("SE_Present", 165, 0, 0)
        PresentNr = game.HandyFunctionsObj.GetStringListByID(PresentListNr)
        MapListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 123, 0, 0))
        LocationsListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 160, 0, 0))

        'Now load userdefined Key
        ChoiceNr = Val(CheckUDSKey("CHOICE", "", 0, 0))
        ' ChoiceNr is the unit number from the popup's SHQ button, or 0 from Cancel; ZoneNr is the
        ' hidden key that the popup stored.
        ZoneNr = Val(CheckUDSKey("ZONE", "", 0, 0))

        ' The IO list is cleared and CLOSEPOPUP is added on every path, Cancel included.
        IO_AddClear()
        SetUDSKey("BACKUPSKIP", 1)
        IO_AddHidden("CLOSEPOPUP", 1)
        If ChoiceNr > 0 Then

            xoffset = 50
            yoffset = 50
            maxwidth = 1000

            ZoneName = game.Data.StringListObj(MapListNr).GetData(0, ZoneNr, 7) 'Name of the Zone

            'Establish new SHQ being the Zone SHQ of ZoneNr
            ZoneSHQ = ChoiceNr
            'Get OldZoneSHQ, in order to safely assign new SHQ.
            ZoneSHQ_LocNr = Val(game.Data.StringListObj(MapListNr).GetData(0, ZoneNr, 6)) 'Get SHQ ID
            ' If no location matches the zone's SHQ ID, the HQ assignment is skipped, but the
            ' officer still reports the change.
            ZoneSHQLoc = game.HandyFunctionsObj.GetLocationByID(ZoneSHQ_LocNr) 'Get SHQ Location Nr

            If ZoneSHQLoc > -1 Then
                game.Data.LocObj(ZoneSHQLoc).HQ = ChoiceNr 'New SHQ assigned to location
            End If

            'Find the SHQ officer of this Zone. If there is none, use the CO.
            CharacterNr = Helper_GetCharacterId(game.Data.RegimeObj(game.Data.Turn).id, 8, 0, 0, -1)
            ' The zone-specific character of type 10 is looked up with this zone number. When it
            ' returns -1, the regime-wide type 8 character speaks instead.
            SHQNr = Helper_GetCharacterId(game.Data.RegimeObj(game.Data.Turn).id, 10, ZoneNr, 0, -1) 'Get SHQCO
            If SHQNr = -1 Then
                SHQNr = CharacterNr 'Get CO
            End If


            TempStringListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 196, 0, 0))
            PeopleTitle = game.Data.StringListObj(TempStringListNr).GetData(0, SHQNr, 2) 'Get First Name
            PeopleTitle2 = game.Data.StringListObj(TempStringListNr).GetData(0, SHQNr, 3) 'Get Last Name
            PeopleTitle3 = game.Data.StringListObj(TempStringListNr).GetData(0, SHQNr, 4) 'Get Suffix 
            TempStr = Helper_GetCharacterJobTitle(SHQNr, False, False) 'Job.Tytle

            PeopleTitle = PeopleTitle2 + " " + PeopleTitle3
            ' Example: a zone named North and a chosen unit named 2nd SHQ give "North is now set
            ' to 2nd SHQ."
            Message = ZoneName + " is now set to " + game.Data.UnitObj(ChoiceNr).Name + "."

            'Now let the officer acknowledge orders
            Helper_PlayWav_Acknowledged(SHQNr, False)
            Helper_Vidcom_Setup(SHQNr, False)
            Helper_Vidcom_Text(Message, False)
            helper_vidcom_buttons(Nothing, False)
        End If

        ' This reset runs on both the Cancel path and the confirm path.
        game.EditObj.UDSinputCounter = -1 ' + Alter it so that just the last query is stored.

    End Sub

    ''' <summary>
    ''' Confirms founding a new zone at the hex stored by the Found City popup. It assigns the chosen
    ''' SHQ, deducts resource points and has the CO acknowledge. CHOICE 0 changes nothing.
    ''' </summary>
    Public Sub Hardcoded_Gui_FoundCity_Commence(ByVal feedback As Integer)
        Dim IOListNr As Integer
        Dim PresentListNr As Integer
        Dim ChoiceNr As Integer
        Dim DataList As String = "SE_Data"
        Dim PresentNr As Integer
        Dim PopupCounter As Integer
        Dim SupportListNr As Integer
        Dim Message As String
        Dim PeopleTitle As String
        Dim LocationNr As Integer
        Dim CharacterNr_Botany As Integer
        Dim TempStr As String
        Dim ChoiceTarget As Integer
        Dim UnitListNr As Integer
        Dim PeopleListNr As Integer
        Dim PeopleNr As Integer
        Dim FromCharacterName As String
        Dim PeopleTitle2 As String
        Dim PeopleTitle3 As String
        Dim TerrainListNr As Integer
        Dim StringList144Nr As Integer
        Dim ItemsListNr As Integer
        Dim DictionaryTextListNr As Integer
        Dim StringList210Nr As Integer
        Dim Location_TerrainTypeStringListNr As Integer
        Dim LocationsListNr As Integer
        Dim xoffset As Integer
        Dim yoffset As Integer
        Dim maxwidth As Integer
        Dim OwnHex As Integer
        Dim OwnerLocationNr As Integer
        Dim ZoneName As String
        Dim ZoneNr As Integer
        Dim CalcZoneNr As Integer
        Dim ZoneTopLeftX As Integer
        Dim ZoneTopLeftY As Integer
        Dim RegimeNr As Integer
        Dim ButtonType As Integer
        Dim WhileCounter As Integer
        Dim PopupTXT_LandMarkHistory As Integer

        IOListNr = CheckStringlistID("SE_IO", 158, 0, 0)
        PresentListNr = CheckStringlistID("SE_Present", 165, 0, 0)
        PresentNr = game.HandyFunctionsObj.GetStringListByID(PresentListNr)
        UnitListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 123, 0, 0))
        LocationsListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 160, 0, 0))
        TerrainListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 148, 0, 0))
        StringList144Nr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 144, 0, 0))
        ItemsListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 149, 0, 0))
        SupportListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 166, 0, 0))
        PeopleListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 196, 0, 0))
        DictionaryTextListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 204, 0, 0))
        StringList210Nr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 210, 0, 0))
        Location_TerrainTypeStringListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 289, 0, 0))

        'Helps identify the chosen button
        ChoiceNr = Val(CheckUDSKey("CHOICE", "", 0, 0))

        ' ZoneNr comes from the ZONE entry of the same SE_Present list and only seeds CalcZoneNr.
        ' Once a choice is made, the zone is looked up again from the hex.
        ZoneNr = Val(game.Data.StringListObj(PresentNr).GetData(0, "ZONE", 1))
        ' X and Y are the keys the Found City popup stored through ExecKey. Without them the zone
        ' would be founded at 0,0.
        ZoneTopLeftX = Val(game.Data.StringListObj(PresentNr).GetData(0, "X", 1))
        ZoneTopLeftY = Val(game.Data.StringListObj(PresentNr).GetData(0, "Y", 1))

        CalcZoneNr = ZoneNr

        RegimeNr = game.Data.RegimeObj(game.Data.Turn).id
        ' The regime-wide type 8 character is the one who acknowledges the founding.
        CharacterNr_Botany = Helper_GetCharacterId(RegimeNr, 8, 0, 0, -1) 'Get CO
        PeopleNr = CharacterNr_Botany
        FromCharacterName = game.Data.StringListObj(PeopleListNr).GetData(0, PeopleNr, 2) 'Get First Name
        PeopleTitle2 = game.Data.StringListObj(PeopleListNr).GetData(0, PeopleNr, 3) 'Get Last Name
        PeopleTitle3 = game.Data.StringListObj(PeopleListNr).GetData(0, PeopleNr, 4) 'Get Suffix 
        TempStr = Helper_GetCharacterJobTitle(PeopleNr, False, False) 'Job.Tytle
        PeopleTitle = PeopleTitle2 + " " + PeopleTitle3

        PopupCounter = 0
        ButtonType = 50
        WhileCounter = 8
        PopupTXT_LandMarkHistory = 0

        IO_AddClear()


        xoffset = 50
        yoffset = 50
        maxwidth = 1000

        ' Only a CHOICE above 0, the SHQ unit number from the popup, founds a zone. Cancel writes
        ' 0, and the method then only clears the IO list and resets the input counter.
        If ChoiceNr > 0 Then

            ChoiceTarget = ChoiceNr
            OwnHex = Val(game.Data.StringListObj(UnitListNr).GetData(0, CalcZoneNr, 6))
            OwnerLocationNr = game.HandyFunctionsObj.GetLocationByID(OwnHex)

            ' The terrain table is queried with the stored X in column 3 and Y in column 4, and
            ' column 9 is requested.
            ZoneNr = Val(game.Data.StringListObj(TerrainListNr).GetData2(3, ZoneTopLeftX, 4, ZoneTopLeftY, 9))

            'Establish the new Zone as if it has always been there.
            Helper_NewZone(ZoneTopLeftX, ZoneTopLeftY)

            ' The zone number is re-read from the hex's "zones" library variable after
            ' Helper_NewZone has run, so the name comes from the zone now on that hex rather than
            ' from the SE_Present key.
            CalcZoneNr = game.Data.MapObj(0).HexObj(ZoneTopLeftX, ZoneTopLeftY).GetHexLibVarValue(game.Data.FindLibVar("zones", DataList))


            ZoneName = game.Data.StringListObj(UnitListNr).GetData(0, CalcZoneNr, 7) 'Get Zone Name
            ' The hex's location, if any, gets the chosen SHQ as its HQ. Without a location (-1)
            ' the zone is still founded and the points are still taken.
            LocationNr = game.Data.MapObj(0).HexObj(ZoneTopLeftX, ZoneTopLeftY).Location
            If LocationNr > -1 Then
                game.Data.LocObj(LocationNr).HQ = ChoiceTarget
            End If

            ' Five resource points are taken on each confirmed founding, with no check of the
            ' current balance in this method.
            game.Data.RegimeObj(game.Data.Turn).ResPts -= 5

            Message = "You founded the Zone of " + ZoneName + "."

            'Now let CO acknowledge orders
            Helper_PlayWav_Acknowledged(CharacterNr_Botany, False)
            Helper_Vidcom_Setup(CharacterNr_Botany, False)
            Helper_Vidcom_Text(Message, False)
            helper_vidcom_buttons(Nothing, False)

        End If

        ' This reset runs whether the player confirmed or cancelled.
        game.EditObj.UDSinputCounter = -1 ' + Alter it so that just the last query is stored.

    End Sub

    Public Sub Hardcoded_Gui_FoundCity_Popup_Makeshift(ByVal feedback As Integer)
        'This is a Popup triggered by "Found Makeshift City".
        Dim IOListNr As Integer
        Dim PresentListNr As Integer
        Dim DataList As String = "SE_Data"
        Dim PopupTXT As String
        Dim SupportListNr As Integer
        Dim SHQNr As Integer
        Dim FoundSHQ As Integer
        Dim UnitListNr As Integer
        Dim PeopleNr As Integer
        Dim TerrainListNr As Integer
        Dim StringList144Nr As Integer
        Dim ItemsListNr As Integer
        Dim LocationsListNr As Integer
        Dim xoffset As Integer
        Dim yoffset As Integer
        Dim maxwidth As Integer
        Dim minwidth As Integer
        Dim ZoneNr As Integer
        Dim ZoneTopLeftX As Integer
        Dim ZoneTopLeftY As Integer
        Dim ButtonType As Integer
        Dim DiTlisT As SimpleList
        Dim UnitHistoricalNr As Integer


        IOListNr = CheckStringlistID("SE_IO", 158, 0, 0)
        PresentListNr = CheckStringlistID("SE_Present", 165, 0, 0)
        UnitListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 123, 0, 0))
        LocationsListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 160, 0, 0))
        TerrainListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 148, 0, 0))
        StringList144Nr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 144, 0, 0))
        ItemsListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 149, 0, 0))
        SupportListNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataList, 166, 0, 0))

        ZoneNr = CheckLibVarHex(game.SelectX, game.SelectY, DataList, "Zones")
        ' The selected hex becomes the position where the new zone will be founded.
        ZoneTopLeftX = game.SelectX
        ZoneTopLeftY = game.SelectY

        ' X and Y are written into the SE_Present list so Hardcoded_Gui_FoundCity_Commence can
        ' read them back from that list. They are stored before any check, even when no SHQ
        ' qualifies.
        ExecKey(PresentListNr, "X", ZoneTopLeftX.ToString, "", "")
        ExecKey(PresentListNr, "Y", ZoneTopLeftY.ToString, "", "")

        DiTlisT = New SimpleList

        FoundSHQ = 0
        For SHQNr = 0 To game.Data.UnitCounter
            ' This is the same SHQ test as in the zone SHQ popup, except that GiveHisVarValue(1)
            ' is not checked here. AndAlso keeps HistoricalUnitObj from being indexed with -1.
            If game.Data.UnitObj(SHQNr).Regime = game.Data.Turn And game.Data.UnitObj(SHQNr).PreDef = -1 And game.Data.UnitObj(SHQNr).IsHQ = True Then
                UnitHistoricalNr = game.Data.UnitObj(SHQNr).Historical
                If UnitHistoricalNr > -1 AndAlso game.Data.HistoricalUnitObj(UnitHistoricalNr).Type = tHistUnitType.SHQ Then
                    'OK SHQ found
                    DiTlisT.Add(SHQNr, 1, 0, 0, 0, 0, 0, True, False)
                    FoundSHQ += 1
                End If
            End If
        Next

        ' The list is sorted before the buttons are drawn, so their order follows the list's sort
        ' rather than the unit scan.
        DiTlisT.Sort()

        SetUDSKey("POPUP", 1)
        SetUDSKey("BACKUPSKIP", 1) 'Won't act as a month passes
        IO_AddClear()

        xoffset = 50
        yoffset = 50
        maxwidth = 1000
        minwidth = 300

        PopupTXT = "Founding a new 'Makeshift' Zone"
        IO_AddText(PopupTXT, xoffset - 2, yoffset, maxwidth, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)

        yoffset += 30
        IO_AddSpacer()

        ' The cost text is shown only when at least one SHQ qualified. Otherwise the explanation
        ' replaces it, and the loop below draws no buttons, leaving only Cancel.
        If FoundSHQ > 0 Then
            PopupTXT = "Cost of making a new 'Makeshift' Zone is 35 PP, 500 Credits and 500 Free Folk/Soldiers." + vbCrLf + vbCrLf + "Please select the SHQ that the new Zone will report to."
        Else
            PopupTXT = "There is no SHQ available to manage the new 'Makeshift' Zone. "
        End If
        yoffset += IO_AddTextAndReturnHeight(PopupTXT, xoffset, yoffset, maxwidth, IO_ColNr.Black, IO_FontNr.Regular)


        yoffset += 25
        IO_AddSpacer()

        ButtonType = CheckGetEventByLib("SE_Present", 853, 0, 0)
        ' Each qualifying SHQ gets a button that writes CHOICE as its unit number, and
        ' Hardcoded_Gui_FoundCity_Commence makes that unit the HQ of the new zone's location.
        For SHQNr = 0 To DiTlisT.Counter


            PeopleNr = DiTlisT.Id(SHQNr)
            ' xoffset is reset to 50 for each button, which is also where the Cancel button is
            ' placed.
            xoffset = 50
            'Displayed Text
            PopupTXT = game.Data.UnitObj(PeopleNr).Name

            IO_AddButton("SELECT " + PopupTXT, xoffset, yoffset, 500, "CHOICE", PeopleNr, 0, "Select this SHQ to create the new Zone", ButtonType, 0)

            yoffset += 40
        Next


        ButtonType = CheckGetEventByLib("SE_Present", 853, 0, 0)
        ' Cancel writes CHOICE 0, which makes Hardcoded_Gui_FoundCity_Commence found nothing and
        ' take no points.
        IO_AddButton("Cancel", xoffset, yoffset, 100, "CHOICE", 0, 0, "Abort new Zone", ButtonType, 0)

    End Sub


End Class
