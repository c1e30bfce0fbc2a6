Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Builds the zone panel for the zone at TempVar(2) and TempVar(3). It draws a detail pane
    ''' chosen by the ZONEDETAIL key and a list of summary rows. It also draws a column of icons for
    ''' nonzero scores, plus the action buttons. The viewer's sight and esurveillance values gate
    ''' what each part shows. Every widget is added after IO_AddClear, so each call rebuilds the
    ''' layout from scratch.
    ''' </summary>
    Public Sub Hardcoded_Gui_Zone3_Bottom(ByVal feedback As Integer)
        ' The locals ending in LT hold string-list indices, resolved once at the top of the sub
        ' and then passed to StringListObj. Many other locals are scratch whose meaning changes
        ' between sections. zoneRegimeID, temp, temp2, maxType, counter, counter2, value and
        ' idString each take several unrelated roles, so find a variable's last assignment before
        ' reading or reusing it.
        Dim planApLT As Integer
        Dim visualPoliticLT As Integer
        Dim intellignecLT As Integer
        Dim esurveillanceIntelligence As Integer
        Dim cultureLT As Integer
        Dim resultLT2 As Integer
        Dim colonizeLT As Integer
        Dim manpowerLT As Integer
        Dim settlementLT As Integer
        Dim zoneObjectFoundationLT As Integer
        Dim truckLT As Integer
        Dim truckDestructionLT As Integer
        Dim trainFacilityLT As Integer
        Dim trainContentLT As Integer
        Dim slotLT As Integer
        Dim popLT As Integer
        Dim popQolLt As Integer
        Dim zoneSettingsLT As Integer
        Dim resultLT3 As Integer
        Dim slotMovementLT As Integer
        Dim zoneSelectionLT As Integer
        Dim unitSponsorLT As Integer
        Dim axisLT As Integer
        Dim proxyLT As Integer
        Dim wtf As Integer
        Dim icNr As IO_ColNr
        ' graphic holds an event id from CheckGetEventByLib. Every list row and icon gets the same
        ' id. Each button then replaces it with its own id just before its IO_AddButton call, so
        ' the order of assignment and use must be kept.
        Dim graphic As Integer
        ' graphicNumeric25 is a 0 or 1 flag in the settings header. It is multiplied by 24 to add
        ' height for the second text line, so any other value would break the row spacing.
        Dim graphicNumeric25 As Integer
        Dim counter As Integer
        Dim counter2 As Integer
        Dim text As String
        Dim sponsorKey As String
        Dim text3 As String
        ' difference is a list row's current value minus its truckLT figure, in the units actually
        ' shown. Its sign picks one of the three arrow pictures and its absolute value is printed
        ' beside the arrow.
        Dim difference As Integer
        Dim characterId As Integer
        Dim zone As Integer
        Dim k1 As Integer
        Dim k2 As Integer
        Dim k3 As Integer
        ' deltaImg holds a picture id. Next to list values it is k1, k2 or k3. In the icon column
        ' it is each icon's own picture, found with FindEventPic just before the icon is drawn.
        Dim deltaImg As Integer
        Dim textWidth As Integer
        Dim pressCommunist As Boolean
        Dim pressRepublic As Boolean
        ' canSee is true only when the viewing slot (Turn) equals the owning slot. It alone gates
        ' every change arrow and delta in both the detail panes and the summary list.
        Dim canSee As Boolean
        Dim backcolor As Color
        Dim id As Integer
        Dim subId As Integer
        Dim popPoints As Integer
        Dim workerPoints As Integer
        Dim idString As String
        ' lastTurn is the truckLT figure for the same key as the list value. It is scaled by 100
        ' wherever the shown value is, so the subtraction stays in display units.
        Dim lastTurn As Integer
        Dim temp As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim name As String
        Dim hq As Integer
        Dim placeholder As String
        ' displayMode picks the detail pane. 1 is settings, 2 population, 3 workers and 4 regime
        ' status. 5 to 8 are happiness, worker happiness, culture and loyalty, 9 is culture types
        ' and 10 to 13 are militancy, unrest, danger and fear. 50 plus n is sponsor row n. The
        ' list rows and icons carry the same numbers in their ZONEDETAIL event pictures.
        Dim displayMode As Integer
        Dim categoryID As Integer
        Dim regimeID As Integer
        Dim zoneRegimeID As Integer
        Dim zoneRegimeID2 As Integer
        ' zoneSightValue comes from column 8 of the zone settings and is used as the owning
        ' regime's id. It is the key for the slot row, the esurveillance lookup, the popLT
        ' threshold, the intelligence rows, the zone logs and the button tests.
        Dim zoneSightValue As Integer
        ' offsetY and NonLTImage are reset at each layout block. The detail pane starts at 140 and
        ' 10, the summary list at 493 and 18, the icon column at 388 and 163, and the buttons at
        ' 1132 and 6.
        Dim offsetY As Integer
        Dim NonLTImage As Integer
        Dim displayText As String
        Dim spiesSightValue As Integer
        ' yourSightValue starts at -1, which hides the panel body. The thresholds tested below are
        ' 2, 3, 6, 7, 8, 10, 12, 13, 14, 15 and 16, and 9999 passes every one of them.
        Dim yourSightValue As Integer
        Dim cultureTradition As Integer
        Dim facilityState As Integer
        ' maxType first holds the slot type from column 1 of slotLT. It then holds truckLT
        ' comparison figures in the detail panes, then the raw worker count in the list, and
        ' finally column 5 of each sponsor row.
        Dim maxType As Integer
        Dim value As Integer
        Dim regimeStringListId As Integer


        '010
        zoneSettingsLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        ' Each SE_Data list id is checked with CheckStringlistID and then mapped by
        ' GetStringListByID to the index that StringListObj is read with. All later reads index
        ' StringListObj with these values directly.
        manpowerLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        truckLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 287, 0, 0))
        colonizeLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        settlementLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        zoneObjectFoundationLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 149, 0, 0))
        truckDestructionLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 166, 0, 0))
        trainFacilityLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        trainContentLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 204, 0, 0))
        popLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
        visualPoliticLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 255, 0, 0))
        resultLT2 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0))
        resultLT3 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 288, 0, 0))
        slotLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        planApLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 289, 0, 0))
        cultureLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 306, 0, 0))
        popQolLt = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 308, 0, 0))
        intellignecLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))
        unitSponsorLT = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 413, 0, 0))
        ' axisLT is resolved with the CheckStringlistID of game.EventRelatedObj rather than with
        ' Me. It is read only to size proxyLT.
        axisLT = Me.game.HandyFunctionsObj.GetStringListByID(Me.game.EventRelatedObj.CheckStringlistID("SE_Data", 125, 0, 0))
        ' Loops over string lists run from 0 to Length inclusive, so this is the number of rows in
        ' axisLT. It is used only as the rainfall divisor. The list needs at least one row, or the
        ' division by zero makes CInt throw an OverflowException.
        proxyLT = Me.game.Data.StringListObj(axisLT).Length + 1

        slotMovementLT = Me.CheckStringlistID("SE_IO", 158, 0, 0)
        ' zoneSelectionLT keeps the raw id returned by CheckStringlistID. It is converted to a
        ' StringListObj index only where the selection is written near the end of the sub.
        zoneSelectionLT = Me.CheckStringlistID("SE_Present", 165, 0, 0)

        '020 get zone
        zone = CInt(CheckLibVarHex(Me.game.Data.TempVar(2), Me.game.Data.TempVar(3), "SE_Data", "Zones"))
        ' The zone's settings row is found by an exact match on the zone number. Columns 1, 2, 10
        ' and 11 go through CInt without Val, so they must hold numeric text. CInt throws
        ' InvalidCastException on blank or non-numeric text.
        hq = CInt(Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 1))
        wtf = CInt(Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 2))
        ' temp and temp2 are shown as the bracketed pair after the city level name in the settings
        ' pane. They must not be reassigned before that point.
        temp = CInt(Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 10))
        temp2 = CInt(Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 11))
        ' Columns 6 and 8 pass through Val first, so a blank or non-numeric cell reads as 0. A 0
        ' in column 6 skips the location lookup, and a 0 in column 8 skips the sight lookups
        ' below.
        zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 6)))
        name = Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 7)
        zoneSightValue = CInt(Val(Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 8)))
        ' zoneSightValue is compared with regime ids elsewhere, so categoryID is the owning
        ' regime's slot index. Any value below 0 means no owner for every use here.
        categoryID = Me.CheckRegimeSlot(zoneSightValue, 0, 0, 0)
        regimeID = -1
        ' Column 6 is a location id. A value of 0 or less leaves regimeID at -1, and therefore
        ' temp3 at -1.
        If zoneRegimeID > 0 Then
            regimeID = Me.game.HandyFunctionsObj.GetLocationByID(zoneRegimeID)
        End If
        ' temp3 stays untouched until the action buttons. PRODUCE UNIT and COLONIZE require a
        ' value above -1.
        temp3 = -1
        If regimeID > -1 Then
            ' temp3 takes the HQ field of the zone's location object. The action buttons test it
            ' only against -1, so any HQ value of 0 or more enables PRODUCE UNIT and COLONIZE for
            ' the owner.
            temp3 = Me.game.Data.LocObj(regimeID).HQ
        End If

        icNr = IO_ColNr.White
        backcolor = Color.FromArgb(100, 255, 255, 0)
        ' The owner's colour at alpha 200 marks the list row or icon of the open pane. With no
        ' owning slot, a translucent yellow is used.
        If categoryID > -1 Then
            backcolor = Color.FromArgb(200, Me.game.Data.RegimeObj(categoryID).Red, Me.game.Data.RegimeObj(categoryID).Green, Me.game.Data.RegimeObj(categoryID).Blue)
        End If

        characterId = -1
        ' The categoryID test keeps RegimeObj from being indexed with -1 when the zone has no
        ' owning slot, and characterId then stays -1.
        If zone > 0 And categoryID > -1 Then
            characterId = Me.Helper_GetCharacterId(Me.game.Data.RegimeObj(categoryID).id, 10, zone, 0, -1)
        End If


        'get display mode
        displayMode = CInt(Val(CheckUDSKey("ZONEDETAIL", "", 0, 0)))
        ' A missing or non-numeric ZONEDETAIL key reads as 0 through Val and falls back to the
        ' settings pane. interfaceCue is 0 only on that fallback. A key explicitly set to 1 also
        ' shows settings but sets interfaceCue to 3.
        If displayMode < 1 Then
            displayMode = 1
            Me.game.EditObj.interfaceCue = 0
        Else
            Me.game.EditObj.interfaceCue = 3
        End If

        '020 pics
        Me.IO_AddClear()
        ' The hidden ZONE value is registered even when zone is 0, and POPUP is reset to 0 on
        ' every rebuild, because IO_AddClear has just discarded the previous layout.
        Me.IO_AddHidden("ZONE", zone)
        Me.IO_AddHidden("POPUP", 0)
        Me.Helper_Hardcoded_Zone_Info(7)
        ' With no zone at the stored coordinates, the layout keeps only the two hidden values and
        ' what Helper_Hardcoded_Zone_Info added. The zone settings lookups above have already run
        ' with zone 0.
        If zone < 1 Then
            Exit Sub
        End If

        '025  pic
        k1 = Me.game.Data.FindEventPic("", 8, "SE_Present")
        ' These three pictures mark list changes. k1 is drawn when a value rose against its
        ' truckLT figure, k2 when it fell, and k3 when it is unchanged.
        k2 = Me.game.Data.FindEventPic("", 9, "SE_Present")
        k3 = Me.game.Data.FindEventPic("", 11, "SE_Present")


        '040 get intelligence
        yourSightValue = -1
        ' These defaults stand whenever the sight lookups are skipped, unless the owner,
        ' fog-of-war or MaxRecon adjustments below replace them.
        spiesSightValue = 0
        esurveillanceIntelligence = 0
        ' zone is already above 0 here because of the early exit. A zone whose column 8 is 0 or
        ' below skips all three lookups and keeps the defaults.
        If zone > 0 And zoneSightValue > 0 Then
            ' Recon and spy counts are looked up by the viewing regime's id and this zone. The
            ' esurveillance figure on the next line is keyed by the owning regime's id instead of
            ' the zone, so it is one figure per pair of regimes. Val turns a non-numeric cell into
            ' 0.
            yourSightValue = CInt(Val(Me.game.Data.StringListObj(resultLT3).GetData3(StringlistGetDataEnum.ByNameExact, Me.game.Data.RegimeObj(Me.game.Data.Turn).id, 1, zone, 2, "recon", 3)))
            spiesSightValue = CInt(Val(Me.game.Data.StringListObj(resultLT3).GetData3(StringlistGetDataEnum.ByNameExact, Me.game.Data.RegimeObj(Me.game.Data.Turn).id, 1, zone, 2, "spies", 3)))
            esurveillanceIntelligence = CInt(Val(Me.game.Data.StringListObj(resultLT2).GetData3(StringlistGetDataEnum.ByNameExact, Me.game.Data.RegimeObj(Me.game.Data.Turn).id, 1, zoneSightValue, 2, "recon", 3)))
        End If

        ' This reset runs before the 9999 overrides. The owner, or any viewer when fog of war is
        ' off, still gets full sight even when this hex's LastLT entry for the viewing regime is
        ' -1.
        If Me.game.Data.MapObj(0).HexObj(Me.game.SelectX, Me.game.SelectY).LastLT(Me.game.Data.Turn) = -1 Then
            yourSightValue = -1
            esurveillanceIntelligence = 0
        End If
        ' categoryID is a regime slot index, so it is compared with Turn, not with a regime id.
        If categoryID = Me.game.Data.Turn Then
            yourSightValue = 9999
            esurveillanceIntelligence = 9999
        End If
        ' With fog of war off, every viewer gets the owner's 9999, so all sight thresholds and
        ' esurveillance checks pass. canSee still differs, so only the owner sees deltas.
        If Me.game.Data.FOWOn = False Then
            yourSightValue = 9999
            esurveillanceIntelligence = 9999
        End If
        ' zoneRegimeID is scratch from here on. It holds MaxRecon only for this test and is
        ' overwritten before each later use. A positive MaxRecon lifts no sight (-1) to 0. That
        ' opens the panel body while every sight-gated value still reads Unknown or stays hidden.
        zoneRegimeID = Me.game.Data.MapObj(0).HexObj(Me.game.SelectX, Me.game.SelectY).MaxRecon
        If zoneRegimeID > 0 And yourSightValue = -1 Then
            yourSightValue = 0
        End If
        If Me.game.Data.FOWOn = False Then
            zoneRegimeID = 9999
        End If

        '045 colors
        pressCommunist = False
        pressRepublic = False
        ' This is column 1 of the owner's slot row. Values 2, 3 and 4 all set pressCommunist, and
        ' 3 also sets pressRepublic. pressCommunist is the flag behind every "Minors do not ..."
        ' and "n/a" text below. It also hides the economic details and the militia size lines.
        maxType = CInt(Me.game.Data.StringListObj(slotLT).GetData(0, zoneSightValue, 1))
        If maxType = 2 Then
            pressCommunist = True
        End If
        If maxType = 3 Then
            pressRepublic = True
            pressCommunist = True
        End If
        If maxType = 4 Then
            pressCommunist = True
        End If
        ' Change arrows and deltas are drawn only for the owning regime. With fog of war off and
        ' sight at 9999, other viewers still see no deltas.
        canSee = False
        If Me.game.Data.Turn = categoryID Then
            canSee = True
        End If


        '050 panels
        If yourSightValue > -1 Or Me.game.Data.Turn = categoryID Then
            ' offsetY is passed as the first position argument and NonLTImage as the second.
            ' Detail rows put the label at offsetY and the value 160 further, stepping NonLTImage
            ' by 19 per row.
            offsetY = 140
            ' Everything from here to the end of the sub sits inside the sight check. This
            ' includes the panes, the list, the icons, the zone selection write and the buttons. A
            ' non-owner with sight -1 therefore gets only the header drawn before the early exit.
            NonLTImage = 10
            ' Both are clamped at 0 and kept for the rest of the sub. The happiness, loyalty and
            ' culture panes open only when these are positive.
            popPoints = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "pop", 2)))
            ' manpowerLT is read by zone and a text key. Its cells pass through CInt without Val,
            ' so they must hold numeric text. The same key in truckLT supplies the comparison
            ' figure for deltas throughout the sub.
            workerPoints = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "worker", 2)))

            '100 settings
            If displayMode = 1 Then
                '010 city level
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "city", 2)))
                ' Cleared first so that the Unknown and NO CITY headers, which are one line each,
                ' step by the short 30.
                graphicNumeric25 = 0
                ' Sight below 2 hides the level entirely. At sight 2 or more, a city value of 0
                ' shows NO CITY and draws no CityLevel string or bracket pair.
                If yourSightValue < 2 Then
                    displayText = "CITY LEVEL: UKNKOWN"
                Else
                    If zoneRegimeID > 0 Then
                        ' The roman numeral and the CityLevel string both use the clamped
                        ' manpowerLT city value. For a city value of 3, the first line shows the
                        ' roman form of 3 and the second line shows the CityLevel string for 3.
                        displayText = "CITY LEVEL: " & Trim(Me.game.HandyFunctionsObj.GetRomanNumerical(zoneRegimeID))
                        displayText = displayText & vbNewLine & Me.Helper_GetString(StringSe1.CityLevel, zoneRegimeID)
                        displayText = displayText & " (" & temp.ToString & "," & temp2.ToString & ")"
                        graphicNumeric25 = 1
                    Else
                        displayText = "NO CITY"
                    End If
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                ' A known city level adds a second line of text, so the step to the next row grows
                ' from 30 to 54.
                NonLTImage += 11 + graphicNumeric25 * 24
                NonLTImage += 19

                '020 temp
                zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 12)))

                ' Column 12 is shown as read, with no clamp, so a negative temperature keeps its
                ' sign. Rainfall below is clamped at 0.
                displayText = "Temperature:"
                Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                displayText = zoneRegimeID.ToString & "°C"
                Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                displayText = "Temperature" & vbNewLine & "This is the average temperature in the zone in degrees celcius this round."
                ' Each tooltip area starts 5 past the label and 10 before the row. At 260 wide and
                ' 40 high it covers both the label and the value 160 further.
                Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                ' Each tooltip area is 40 high, while rows advance by 19. A row's area therefore
                ' overlaps the next row's area by 21.
                NonLTImage += 19

                '030 rainfal
                zoneRegimeID = Math.Max(0, CInt(Val(Me.game.Data.StringListObj(zoneSettingsLT).GetData(StringlistGetDataEnum.ByNameExact, zone, 13))))
                ' Stored rainfall is divided by the row count of axisLT before display. CInt
                ' rounds half to even. With 12 rows, a stored 606 gives 50.5 and shows 50mm, while
                ' 618 gives 51.5 and shows 52mm.
                zoneRegimeID = CInt(zoneRegimeID / proxyLT)

                displayText = "Rainfall:"
                Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                ' The mm suffix is added after the rounding, so rainfall that rounds to 0 still
                ' shows 0mm.
                displayText = zoneRegimeID.ToString & "mm"
                Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                displayText = "Rainfall" & vbNewLine & "The average amount of rainfall in the zone this round."
                Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                ' Truck points and truck AP are shown only to the owning slot. canSee tests the
                ' same condition, so the delta calls inside this block always run.
                If Me.game.Data.Turn = categoryID Then
                    NonLTImage += 19

                    '060 truck points
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "truckPoints", 2)))
                    maxType = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "truckPoints", 2)))

                    displayText = "Truck points:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = zoneRegimeID.ToString
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    If canSee = True Then
                        ' The delta position is estimated at 10 units per character of the value
                        ' text. A value of "1234" puts the delta 50 past the value column. The
                        ' change is the manpowerLT figure minus the same key in truckLT.
                        Me.Helper_AddDeltaTextAndGraphic(10 + offsetY + 160 + displayText.Length * 10, NonLTImage + 5, zoneRegimeID - maxType, "", False)
                    End If

                    displayText = "Truck Points" & vbNewLine & "The amount of logistical truck points generated by this zone. These will be used in the next turn to provide your Logistical Network."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)

                    NonLTImage += 19

                    '070 apruck
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "truckFreeAp", 2)))
                    ' Both sides are clamped at 0 before subtracting. A current 55 against a
                    ' truckLT 40 passes +15 to Helper_AddDeltaTextAndGraphic, and a current 0
                    ' against 20 passes -20.
                    maxType = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "truckFreeAp", 2)))

                    displayText = "Truck AP:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    ' The width estimate counts the " ap" suffix as well, so "12 ap" has five
                    ' characters and places the delta 60 past the value column.
                    displayText = zoneRegimeID.ToString & " ap"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    If canSee = True Then
                        Me.Helper_AddDeltaTextAndGraphic(10 + offsetY + 160 + displayText.Length * 10, NonLTImage + 5, zoneRegimeID - maxType, "", False)
                    End If

                    displayText = "Truck AP" & vbNewLine & "The action point range that the logistical truck points can use. These will be used in the next turn to provide your Logistical Network."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                End If

                ' Only non-owners see their recon level and spy count, in place of the truck rows.
                ' The 19 step before each row is taken inside this branch.
                If Me.game.Data.Turn <> categoryID Then
                    '080 recon
                    NonLTImage += 19

                    ' The adjusted sight is shown, not the raw lookup. It reads 0 after the
                    ' MaxRecon lift and 9999 with fog of war off.
                    zoneRegimeID = yourSightValue

                    displayText = "Recon Level:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = zoneRegimeID.ToString
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Zone Recon Level" & vbNewLine & "The amount of zone recon points you have on this specific zone."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)

                    '090 spies
                    NonLTImage += 19

                    ' spiesSightValue stays 0 when the owner column is 0 or below, because its
                    ' lookup is skipped. It is only displayed here and never used as a gate.
                    zoneRegimeID = spiesSightValue

                    displayText = "Spies operative:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = zoneRegimeID.ToString
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Spies operative" & vbNewLine & "How many spies do you have gathering intelligence in this zone."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)

                End If
            End If

            ' Unlike the happiness, loyalty and culture panes, the population and workers panes
            ' open even when their count is 0.
            If displayMode = 2 Then
                '110 populaiton
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "pop", 2)))
                ' Stored population counts are in hundreds, so a stored 123 shows as 12.300. A
                ' stored value above 21,474,836 overflows Integer on this multiplication.
                zoneRegimeID *= 100
                displayText = zoneRegimeID.ToString
                ' One '.' is inserted before the last three digits as a thousands separator, so
                ' 12300 shows as 12.300. Only one separator is ever added, so 1234500 shows as
                ' 1234.500.
                If zoneRegimeID >= 1000 Then
                    displayText = Left(displayText, displayText.Length - 3) & "." & Right(displayText, 3)
                End If
                If yourSightValue < 3 Then
                    displayText = "Unknown"
                End If
                displayText = "POP: " & displayText
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 210, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                ' Only 11 is added after the header. Each following block adds its own 19 before
                ' its first row, so a skipped block leaves no blank gap.
                NonLTImage += 11
                ' The economic lines need sight 15, a non-minor owner and a positive population.
                If pressCommunist = False And popPoints > 0 And yourSightValue >= 15 Then
                    ' Reset to 0 so that a truckDestructionLT list with no popPoints row shows 0
                    ' private jobs.
                    zoneRegimeID = 0
                    NonLTImage += 19
                    'get private job
                    For counter = 0 To Me.game.Data.StringListObj(truckDestructionLT).Length
                        If Me.game.Data.StringListObj(truckDestructionLT).Data(counter, 1) = "popPoints" Then
                            zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(truckDestructionLT).Data(counter, 3)))
                        End If
                    Next
                    ' A negative or non-numeric column 3 ends as 0 before the ×100 scaling.
                    If zoneRegimeID < 1 Then
                        zoneRegimeID = 0
                    End If
                    ' A column value of 12 becomes 1200 and, after the separator step, shows as
                    ' 1.200 jobs.
                    zoneRegimeID *= 100
                    displayText = "Private jobs:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString
                    If zoneRegimeID >= 1000 Then
                        displayText = Left(displayText, displayText.Length - 3) & "." & Right(displayText, 3)
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Private Jobs" & vbNewLine & "If you have more Private Jobs than Population your Private Economy will perform below peak performance."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '120 emergency food
                    zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(planApLT).GetData(0, zone, 9)))
                    ' planApLT is read by zone with the column given directly. Column 9 is the
                    ' food flag, 3 and 4 the signup bonuses, and 7 and 8 the per-turn caps.
                    ' Columns 2, 5 and 6 are read in the workers pane.
                    displayText = "Emergency Food:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Not allowed"
                    ' Only exactly 1 shows Allowed. 0, a blank cell read as 0 by Val, and any
                    ' other number all show Not allowed.
                    If zoneRegimeID = 1 Then
                        displayText = "Allowed"
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Emergency Food" & vbNewLine & "Can be allowed through giving Zone Orders. If you do you'll support your Population with food handouts if they cannot provide for themselves."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '125 emergency food given
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "emergencyFoodGiven", 2)))
                    ' The amount given is clamped at 0 and printed raw, with no scaling and no
                    ' thousands separator, unlike the counts above.
                    displayText = "Emerg. Food Given:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Emergency Food Given" & vbNewLine & "The fact that you allowed Emergency Food does not mean you'll have the Food available. Here is what was actually given."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '130 military recruit signup bonus
                    zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(planApLT).GetData(0, zone, 3)))
                    displayText = "Recruit signup:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' Stored in thousandths of a credit: 1500 shows as 1.5 Cr and 250 as 0.25 Cr.
                    displayText = Math.Round((zoneRegimeID / 1000), 3).ToString & " Cr"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Military Recruit Signup Bonus" & vbNewLine & "The higher the bonus, the more recruits you'll find. Can be set through giving Zone Orders."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '140 max military recruitment
                    zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(planApLT).GetData(0, zone, 7))) * 100
                    ' The cap is scaled by 100 like the counts but printed without the separator,
                    ' so a stored 15 shows as 1500 recruits.
                    displayText = "Max recruit/t:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " recruits"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Maximum Military Recruitment per turn" & vbNewLine & "Recruitment reduces your Population and Recruits need to be fed. So you might want to set a maximum on recruitment through Zone Orders."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19


                    '145 colonists signup bonus
                    zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(planApLT).GetData(0, zone, 4)))
                    displayText = "Colonist signup:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' Same thousandths scale as the recruit bonus, so a stored 75 shows 0.075 Cr.
                    ' Double.ToString uses the current culture, so the decimal mark may be a
                    ' comma. The counts always use a literal '.' as their thousands mark.
                    displayText = Math.Round((zoneRegimeID / 1000), 3).ToString & " Cr"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Colonist Signup Bonus" & vbNewLine & "The higher the bonus, the more colonists you'll find. Can be set through giving Zone Orders."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '150 max colonits growth
                    zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(planApLT).GetData(0, zone, 8))) * 100
                    ' The colonist cap is scaled by 100 without a separator, so a stored 7 shows
                    ' as 700 colonist.
                    displayText = "Max colonist/t:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " colonist"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Maximum Colonist Recruitment per turn" & vbNewLine & "Recruitment reduces your Population and Colonists need to be fed. So you might want to set a maximum on recruitment through Zone Orders."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)

                End If
                ' Free folk need only sight 3 and a non-minor owner; population may be zero.
                If pressCommunist = False And yourSightValue >= 3 Then
                    NonLTImage += 19
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "freeFolk", 2)))

                    displayText = "Free Folk:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' Scaled after the label is drawn. A stored 8 shows 800, and a stored 45 shows
                    ' 4.500.
                    zoneRegimeID *= 100

                    displayText = zoneRegimeID.ToString
                    If zoneRegimeID >= 1000 Then
                        displayText = Left(displayText, displayText.Length - 3) & "." & Right(displayText, 3)
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Free Folk" & vbNewLine & "Wild, independent and hidden people outside your control, living somewhere in the outbacks of this Zone. They can be potential new Population."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)

                End If
            End If

            '200 workers
            If displayMode = 3 Then
                ' The header goes through three overrides in turn: the formatted count, then
                ' Uknown below sight 6, then the minors text. A minor owner's text therefore
                ' replaces the missing-sight text.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "worker", 2)))
                zoneRegimeID *= 100

                displayText = zoneRegimeID.ToString
                If zoneRegimeID >= 1000 Then
                    displayText = Left(displayText, displayText.Length - 3) & "." & Right(displayText, 3)
                End If
                If yourSightValue < 6 Then
                    displayText = "Uknown"
                End If
                displayText = "WORKERS: " & displayText
                If pressCommunist = True Then
                    displayText = "Minors do not have workers"
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 210, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                ' Unlike the population pane, the full 30 step is taken here, and the job block
                ' adds no step before its first row.
                NonLTImage += 30

                If pressCommunist = False And workerPoints > 0 And yourSightValue >= 15 Then
                    zoneRegimeID = 0
                    'get worker job
                    For counter = 0 To Me.game.Data.StringListObj(truckDestructionLT).Length
                        If Me.game.Data.StringListObj(truckDestructionLT).Data(counter, 1) = "workerPoints" Then
                            zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(truckDestructionLT).Data(counter, 3)))
                        End If
                    Next
                    If zoneRegimeID < 1 Then
                        zoneRegimeID = 0
                    End If
                    zoneRegimeID *= 100
                    displayText = "Public jobs:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString
                    If zoneRegimeID >= 1000 Then
                        displayText = Left(displayText, displayText.Length - 3) & "." & Right(displayText, 3)
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Public Jobs" & vbNewLine & "If you have more Public Jobs than Workers you have an efficiency problem and should consider recruiting more Workers or Mothballing/Closing Public Assets."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19


                    '205 worker salary
                    zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(planApLT).GetData(0, zone, 2)))
                    ' Salary uses the thousandths credit scale, so a stored 2500 shows 2.5 Cr and
                    ' a stored 0 shows 0 Cr.
                    displayText = "Worker salary:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = Math.Round((zoneRegimeID / 1000), 3).ToString & " Cr"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Worker Salary" & vbNewLine & "The higher the Worker Salary, the more Workers you'll recruit and the less that will leave you. Can be set through giving Zone Orders."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '207 worker hire policy
                    zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(planApLT).GetData(0, zone, 5)))
                    ' temp can be reused here because panes are exclusive. Its settings-pane
                    ' bracket value is read only when displayMode is 1.
                    temp = CInt(Val(Me.game.Data.StringListObj(planApLT).GetData(0, zone, 6)))

                    displayText = "Hiring policy:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = ""
                    ' The hiring target is stored in hundreds and formatted like the counts, so
                    ' 150 shows as 15.000. Only policies 2 and 3 display it.
                    temp *= 100
                    placeholder = temp.ToString
                    If temp >= 1000 Then
                        placeholder = Left(placeholder, placeholder.Length - 3) & "." & Right(placeholder, 3)
                    End If
                    ' Zero or below means Flexible, and 1 to 3 are the named policies. Any other
                    ' value leaves the text empty.
                    If zoneRegimeID <= 0 Then
                        displayText = "Flexible"
                    End If
                    If zoneRegimeID = 1 Then
                        displayText = "Hire if necc."
                    End If
                    If zoneRegimeID = 2 Then
                        displayText = "Fixed to " & placeholder
                    End If
                    If zoneRegimeID = 3 Then
                        displayText = "Hire till " & placeholder
                    End If

                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Worker Hiring Policy" & vbNewLine & "You can choose between several modes through giving Zone Orders. Workers will be hired every start of turn."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                End If
            End If

            '300 regime
            If displayMode = 4 Then
                ' After the clamp, only 0 satisfies the first test, and only 1 gives the
                ' Unincorporated text.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "occupationMode", 2)))
                If zoneRegimeID <= 0 Then
                    displayText = "STATUS: Incorporated"
                End If
                If zoneRegimeID = 1 Then
                    displayText = "STATUS: Unincorparated"
                End If

                If yourSightValue < 8 Then
                    If categoryID > -1 AndAlso Me.game.Data.RegimeObj(categoryID).AI = False Then
                        displayText = "STATUS: Unknown"
                    Else
                        displayText = "STATUS: Unknown"
                    End If
                End If

                If pressCommunist = True Then
                    displayText = "Minors do not use status"
                End If

                ' This check runs last, so it overrides both earlier texts. Without esurveillance
                ' on the owning regime, the status reads Unknown even for a minor.
                If esurveillanceIntelligence < 1 Then
                    displayText = "STATUS: Unknown"
                End If

                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 270, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

                displayText = "Incorporated or Unincorporated Zone" & vbNewLine & "Make a Zone Incorporated to have access to full features in this Zone. An Unincorporated Zone does not impact your Regime Levels, pays much less Tax and keeps its local culture."
                Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                NonLTImage += 30


                ' The economic rows need sight 15 and a non-minor owner. Unlike the status line,
                ' they do not depend on esurveillance.
                If pressCommunist = False And yourSightValue >= 15 Then
                    ' Administrative strain is printed as a whole-number percent straight from the
                    ' clamped stored value.
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "administrativeStrain", 2)))

                    displayText = "Admin.Strain:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = zoneRegimeID.ToString & "%"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Administrative Strain %" & vbNewLine & "Functions as a production penalty on items. The higher it is, the less efficient your management of the Zone will be."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '310 investing
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "publicBudget", 2)))
                    ' Investment figures are whole credits, printed without scaling or separator.
                    displayText = "Investment/t:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " Cr"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Investment per turn" & vbNewLine & "If you want to see the Private Economy furhter developed alocate Investment Budget for the Zone through Zone Orders."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '320 investmnet given
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "publicBudgetGiven", 2)))
                    displayText = "Investment Given:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " Cr"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Investment Given" & vbNewLine & "You can have a policy in place, but you must have the Credits to actually implement it. This is the amount actually invested."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '325 investment treasure
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "publicCredits", 2)))
                    displayText = "Invest. Treasure:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 190, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " Cr"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Investment Treasury" & vbNewLine & "Your investments every turn go into this Treasury. Once the Treasury + Private Funds is high enough to purchase a new Private Asset it will happen."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '330 private wealth
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "popCredits", 2)))
                    ' maxType holds the truckLT popCredits for the delta. A current 120 against
                    ' 100 passes +20.
                    maxType = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "popCredits", 2)))

                    displayText = "Private funds:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " Cr"
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    If canSee = True Then
                        ' 170 + offsetY equals the 10 + 160 + offsetY used for the truck rows, so
                        ' the delta lands at the same place for the same text length.
                        Me.Helper_AddDeltaTextAndGraphic(170 + offsetY + displayText.Length * 10, NonLTImage + 5, zoneRegimeID - maxType, "", False)
                    End If
                    displayText = "Private Funds" & vbNewLine & "The Private Economy can run a surplus and this will result in growing Private Funds. Private Funds can also be used by Population to buy Food when they have shortages."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    '340 private food
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "privateFood", 2)))
                    maxType = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "privateFood", 2)))

                    displayText = "Private food:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    If canSee = True Then
                        Me.Helper_AddDeltaTextAndGraphic(170 + offsetY + displayText.Length * 10, NonLTImage + 5, zoneRegimeID - maxType, "", False)
                    End If
                    displayText = "Private Food" & vbNewLine & "The Population usually stockpiles food to prepare for unforseen disasters."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)

                    ' Income per capita divides by population in people (the stored count ×100).
                    ' It is drawn only when population is positive, which keeps the division
                    ' defined. Growth of 5000 with a stored population of 50 shows 1 Cr.
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "privateCreditsGrowth", 2)))
                    temp = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "pop", 2)))
                    If temp > 0 Then
                        NonLTImage += 19
                        displayText = "Income per Capita:"
                        Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        ' The division is in floating point and is rounded to 3 places. A growth
                        ' of 1000 over a stored population of 40 (4000 people) shows 0.25 Cr.
                        displayText = Math.Round((zoneRegimeID / (temp * 100)), 3).ToString & " Cr"
                        Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        displayText = "Population Income per Capita" & vbNewLine & "Interesting to compare with your Workers Salary since it plays a big role in determining if the Workers will be happy with the Salary you provide."
                        Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    End If

                End If
            End If

            '400 pop.hapiness
            If displayMode = 5 And popPoints > 0 Then
                ' The popPoints test in the pane condition already guarantees population. The
                ' header is then gated only by sight 3 and the minor flag.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "popHapiness", 2)))

                displayText = "POP.HAPPINESS: " & zoneRegimeID.ToString
                If yourSightValue < 3 Then
                    displayText = "POP.HAPPINESS: Unknown"
                End If
                If pressCommunist = True Then
                    displayText = "Minors do not use happiness."
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 250, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                NonLTImage += 11

                ' Hunger needs sight 13. Unlike the economic rows, it is shown even when the owner
                ' is a minor.
                If yourSightValue >= 13 Then
                    NonLTImage += 19

                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "popHunger", 2)))
                    displayText = "Hunger:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " pts"
                    ' A hunger of 0 shows "none" instead of "0 pts".
                    If zoneRegimeID < 1 Then
                        displayText = "none"
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Population Hunger Score" & vbNewLine & "Between 0-100 it has bad effect on happiness. Above 100 starvation starts."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                End If

                'get extra casualty zone
                If categoryID = Me.game.Data.Turn Then
                    ' counter2 holds the owner's extra threshold percent and defaults to 0. The
                    ' block is owner-only, so popLT is keyed by the owner's id.
                    counter2 = 0
                    ' The owner's extra threshold percent applies only when it is positive. Both
                    ' the short-term and the long-term threshold grow by it.
                    If CInt(Val(Me.game.Data.StringListObj(popLT).GetData2(StringlistGetDataEnum.ByNameExact, zoneSightValue, 1, "extraCasualtyTreshold", 2))) > 0 Then
                        counter2 = CInt(Val(Me.game.Data.StringListObj(popLT).GetData2(StringlistGetDataEnum.ByNameExact, zoneSightValue, 1, "extraCasualtyTreshold", 2)))
                    End If

                    NonLTImage += 19
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "shortTermWarCasualtyTreshold", 2)))

                    displayText = "Short Caslt Tresh:"
                    ' Thresholds and casualties are stored in tenths of a percent. A stored
                    ' threshold of 200 with an extra 25 becomes 250 and shows as 25%. CInt rounds
                    ' the added part half to even: 205 with an extra 10 adds 20.5, which becomes
                    ' 20.
                    zoneRegimeID = zoneRegimeID + CInt(zoneRegimeID * counter2 / 100)
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = Math.Round((zoneRegimeID / 10), 1).ToString & "%"
                    If zoneRegimeID < 1 Then
                        displayText = "none"
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Short Term Casualty Threshold" & vbNewLine & "Maximum average casualties over the last 3 rounds that the Inhabitants can support without negative consequences."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    ' The casualty figures are shown as stored. Only the two thresholds are raised
                    ' by counter2.
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "shortTermWarCasualties", 2)))
                    displayText = "Short Casualties:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = Math.Round((zoneRegimeID / 10), 1).ToString & "%"
                    If zoneRegimeID < 1 Then
                        displayText = "none"
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Short Term Casualties" & vbNewLine & "Average casualties per round over the last 3 rounds."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19


                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "longTermWarCasualtyTreshold", 2)))
                    ' Same rounding as the short-term threshold. A stored 300 with an extra 15
                    ' adds 45, becomes 345 and shows as 34.5%.
                    zoneRegimeID = zoneRegimeID + CInt(zoneRegimeID * counter2 / 100)

                    displayText = "Long Caslt Tresh:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = Math.Round((zoneRegimeID / 10), 1).ToString & "%"
                    If zoneRegimeID < 1 Then
                        displayText = "none"
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Long Term Casualty Threshold" & vbNewLine & "Maximum average casualties over the last 20 rounds that the Inhabitants can support without negative consequences."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "longTermWarCasualties", 2)))
                    displayText = "Long Casualties:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = Math.Round((zoneRegimeID / 10), 1).ToString & "%"
                    If zoneRegimeID < 1 Then
                        displayText = "none"
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Long Term Casualties" & vbNewLine & "Average casualties per round over the last 20 rounds."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                End If

            End If

            '500 workers.hapiness
            If displayMode = 6 And workerPoints > 0 Then
                ' Worker happiness opens only with a positive worker count. Its header uses the
                ' same sight 6 threshold as the workers list row.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "workerHapiness", 2)))

                displayText = "WORKER.HAPPINESS: " & zoneRegimeID.ToString
                If yourSightValue < 6 Then
                    displayText = "WORKER.HAPPINESS: Unknown"
                End If
                If pressCommunist = True Then
                    displayText = "Minors do not use happiness."
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 250, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                NonLTImage += 30

                ' Worker hunger also needs sight 13 and is not hidden for a minor owner.
                If yourSightValue >= 13 Then
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "workerHunger", 2)))
                    displayText = "Hunger:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " pts"
                    If zoneRegimeID < 1 Then
                        displayText = "none"
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Worker Hunger Score" & vbNewLine & "Between 0-100 it has bad effect on happiness. Above 100 starvation starts. Workers consider Food shortages as a major breach of their confidence."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                End If

            End If

            '600 culture
            If displayMode = 7 And (popPoints > 0 Or workerPoints > 0) Then
                ' The culture pane opens with population or workers. Its header needs sight 7, the
                ' same as the culture list row.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "culture", 2)))

                displayText = "CULTURE: " & zoneRegimeID.ToString
                If yourSightValue < 7 Then
                    displayText = "CULTURE: Unknown"
                End If
                If pressCommunist = True Then
                    displayText = "Minors do not use culture."
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 210, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                NonLTImage += 30

                ' Quality of life and its four subscores need sight 15 and a non-minor owner.
                ' Their values sit 180 right of the label, 20 further than in most panes.
                If pressCommunist = False And yourSightValue >= 15 Then
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "qol", 2)))
                    displayText = "Quality of Life:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " pts"
                    Me.IO_AddText(displayText, offsetY + 180, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Quality of Life (QOL)" & vbNewLine & "If QOL is higher than Zone Culture it will increase Happiness. If it is lower than Zone Culture it will decrease Happiness. " & vbNewLine & "The Zone QOL is a score based on the QOL Subscores: QOL_Health, QOL_Security, QOL_Education and QOL_Entertainment."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    ' temp holds the asset-generated part, read from the qol_ key, and appears
                    ' only in the tooltip. The row itself shows the total under the plain key.
                    temp = Max(0, CInt(game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "qol_health", 2)))
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "health", 2)))
                    displayText = "Health:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " pts"
                    Me.IO_AddText(displayText, offsetY + 180, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Quality of Life Health subscore" & vbNewLine & "These scores get generated by Assets like Hospitals or Sewers." & vbNewLine & "Points generated by assets: " & temp.ToString
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    temp = Max(0, CInt(game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "qol_security", 2)))
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "security", 2)))
                    displayText = "Security:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " pts"
                    Me.IO_AddText(displayText, offsetY + 180, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Quality of Life Security subscore" & vbNewLine & "These scores get generated by Assets like Scout Station." & vbNewLine & "Points generated by assets: " & temp.ToString
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    temp = Max(0, CInt(game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "qol_education", 2)))
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "education", 2)))
                    displayText = "Education:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " pts"
                    Me.IO_AddText(displayText, offsetY + 180, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Quality of Life Education subscore" & vbNewLine & "These scores get generated by Assets like Schools or Universities." & vbNewLine & "Points generated by assets: " & temp.ToString
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    temp = Max(0, CInt(game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "qol_entertainment", 2)))
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "entertainment", 2)))
                    displayText = "Entertainment:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & " pts"
                    Me.IO_AddText(displayText, offsetY + 180, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Quality of Life Entertainment subscore" & vbNewLine & "These scores get generated by Assets like Arena's or Brothels." & vbNewLine & "Points generated by assets: " & temp.ToString
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                End If

            End If

            '700 pop.loyalty
            If displayMode = 8 And popPoints > 0 Then
                ' Loyalty needs population and sight 3 like population happiness, and it has no
                ' detail rows below its header.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "popLoyalty", 2)))

                displayText = "POP.LOYALTY: " & zoneRegimeID.ToString
                If yourSightValue < 3 Then
                    displayText = "POP.LOYALTY: Unknown"
                End If
                If pressCommunist = True Then
                    displayText = "Minors do not use loyalty."
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 210, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                NonLTImage += 30
            End If

            '800 popc.culture, trad and fertility
            If displayMode = 9 Then
                ' value is the zone's culture id, and temp2 is the owner's regime culture id from
                ' column 2 of its slot row. Column 4 of cultureLT gives the name for each.
                value = CInt(Val(Me.game.Data.StringListObj(zoneSettingsLT).GetData(0, zone, 9)))
                ' temp is the clamped population here. It decides the None text and whether the
                ' CAS, tradition and fertility rows appear.
                temp = Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "pop", 2)))
                temp2 = CInt(Val(Me.game.Data.StringListObj(slotLT).GetData(0, zoneSightValue, 2)))

                displayText = "ZONE CULTURE TYPE: "
                idString = Me.game.Data.StringListObj(cultureLT).GetData(StringlistGetDataEnum.ByNameExact, value, 4)
                ' The overrides run in order: no culture id, then no population, then low sight.
                ' Unknown therefore replaces None whenever sight is below 3.
                If value < 1 Then
                    idString = "None"
                End If
                If temp < 1 Then
                    idString = "None"
                End If
                If yourSightValue < 3 Then
                    idString = "Unknown"
                End If
                ' A name longer than 24 characters is cut to its first 24 plus a '.', so a
                ' 30-character name shows 25 characters.
                If idString.Length > 24 Then
                    idString = Left(idString, 24) & "."
                End If
                Me.IO_AddText(displayText & vbNewLine & idString, offsetY - 2, NonLTImage, 270, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                ' The 34 step leaves room for the two-line header. The rows below add their own 19
                ' on top.
                NonLTImage += 34

                ' CAS is listed only when the zone culture differs from the owner's regime
                ' culture, the zone has population and sight is at least 3.
                If temp2 <> value And temp > 0 And yourSightValue >= 3 Then
                    NonLTImage += 19
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "cas", 2)))
                    displayText = "CAS:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString & "%"
                    Me.IO_AddText(displayText, offsetY + 180, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Cultural Adjustment Score (CAS)" & vbNewLine & "Once this score reaches 100% the Inhabitants of this Zone will switch their Culture to your Regime Culture."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                End If
                ' Tradition and fertility do not depend on the owner's culture, so they show even
                ' when CAS is hidden because the two cultures match.
                If temp > 0 And yourSightValue >= 3 Then
                    NonLTImage += 19
                    ' Tradition and fertility are read from popQolLt for the zone culture id, not
                    ' for the zone itself.
                    cultureTradition = CInt(Val(Me.game.Data.StringListObj(popQolLt).GetData2(0, value, 1, "tradition", 2)))
                    displayText = "Tradition:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = cultureTradition.ToString & "%"
                    Me.IO_AddText(displayText, offsetY + 180, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Tradition" & vbNewLine & "Negative score means this Culture is not very Traditional. Positive scores means they are more Traditional. Tradition influences speed of Cultural Adjustment."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19
                    cultureTradition = CInt(Val(Me.game.Data.StringListObj(popQolLt).GetData2(0, value, 1, "fertility", 2)))
                    displayText = "Fertility:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = cultureTradition.ToString & "%"
                    Me.IO_AddText(displayText, offsetY + 180, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = "Fertility" & vbNewLine & "Negative score means this Culture is not very Fertile. Positive scores means they are more Fertile. Fertility influences natural growth by reproduction of the Inhabitants."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                End If

                ' The regime culture block is drawn for every viewer who opens this pane. Only
                ' temp2 and esurveillance decide its text.
                NonLTImage += 19


                displayText = "REGIME CULTURE TYPE: "
                ' For a temp2 of 0 or less, the lookup still runs and its result is then replaced
                ' by None.
                idString = Me.game.Data.StringListObj(cultureLT).GetData(StringlistGetDataEnum.ByNameExact, temp2, 4)
                If temp2 < 1 Then
                    idString = "None"
                End If
                ' The regime culture needs esurveillance of at least 2, independent of zone recon.
                If esurveillanceIntelligence < 2 Then
                    idString = "Unknown"
                End If
                If idString.Length > 24 Then
                    idString = Left(idString, 24) & "."
                End If
                Me.IO_AddText(displayText & vbNewLine & idString, offsetY - 2, NonLTImage, 270, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                NonLTImage += 40
            End If

            '900 militancy
            If displayMode = 10 Then
                ' All three militia values are read before the sight check. subId and temp are
                ' scaled only inside the sight branch, so their raw values are never shown.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "militancy", 2)))
                subId = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "militiaManpower", 2)))
                temp = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "militiaEquipment", 2)))

                displayText = "MILITANCY: " & zoneRegimeID.ToString
                If yourSightValue < 10 Then
                    displayText = "MILITANCY: Unknown"
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 210, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                NonLTImage += 30

                ' The manpower, equipment and replacement rows are not hidden for minors. Only the
                ' two size rows further down are.
                If yourSightValue >= 10 Then
                    displayText = "Manpower pool:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' Stored in hundreds like population, with the same single separator.
                    subId *= 100
                    displayText = subId.ToString
                    If subId >= 1000 Then
                        displayText = Left(displayText, displayText.Length - 3) & "." & Right(displayText, 3)
                    End If
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    ' id holds the truckLT manpower in raw units, the comparison figure for the
                    ' manpower delta.
                    id = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "militiaManpower", 2)))
                    If canSee = True Then
                        ' Manpower is shown ×100 but stored raw, so the delta divides back,
                        ' subtracts the truckLT figure and scales again. A stored 37 against 35
                        ' gives (3700/100 - 35) × 100 = 200.
                        Me.Helper_AddDeltaTextAndGraphic(170 + offsetY + displayText.Length * 10, NonLTImage + 5, (CInt(subId / 100) - id) * 100, "", False)
                    End If

                    displayText = "Manpower pool" & vbNewLine & "Militia that are pooled at the militia HQs, but not yet assigned to militia units."
                    ' This tooltip area and the equipment one start 50 left of the label and are
                    ' 140 wide. Other rows start 5 right of the label and are 260 wide.
                    Me.IO_AddEventPic(offsetY - 50, NonLTImage - 10, 140, 40, -1, displayText, -1)
                    NonLTImage += 19

                    displayText = "Equipment pool:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' Equipment is displayed ×10 with no separator, so a stored 12 shows 120 and a
                    ' stored 150 shows 1500.
                    temp *= 10
                    displayText = temp.ToString
                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "militiaEquipment", 2)))
                    If canSee = True Then
                        ' Equipment is shown ×10, and the delta is scaled the same way. A stored
                        ' 12 against 15 gives (120/10 - 15) × 10 = -30.
                        Me.Helper_AddDeltaTextAndGraphic(170 + offsetY + displayText.Length * 10, NonLTImage + 5, (CInt(temp / 10) - zoneRegimeID) * 10, "", False)
                    End If

                    displayText = "Equipment pool" & vbNewLine & "Vehicles, afv's, artillery that are pooled at militia HQs, but not yet assigned to militia units."
                    Me.IO_AddEventPic(offsetY - 50, NonLTImage - 10, 140, 40, -1, displayText, -1)
                    NonLTImage += 19

                    ' Replacement counts are clamped at 0 and shown without scaling.
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "manpowerReplacements", 2)))
                    displayText = "Manp. Repl Sent:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString

                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Manpower Replacements Sent" & vbNewLine & "How many troops of the Militia Manpower Pool were used to reinforce Militia units that suffered losses."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "equipmentReplacements", 2)))
                    displayText = "Eqp. Repl Sent:"
                    Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    displayText = zoneRegimeID.ToString

                    Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Equipment Replacements Sent" & vbNewLine & "How many equipment of the Militia Equipment Pool were used to reinforce Militia units that suffered losses."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19

                    If pressCommunist = False Then
                        ' The stored maximum is doubled and then ×100, so a stored 15 shows as
                        ' 3000. No thousands separator is added.
                        zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "maxMilitiaSize", 2))) * 2
                        displayText = "Maximum Size:"
                        Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        zoneRegimeID *= 100
                        displayText = zoneRegimeID.ToString
                        Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        displayText = "Maximum Size of Militia Pool" & vbNewLine & "Once the Militia reaches this size do not expect it to grow anymore. Growth already tapers off once Militia size surpasses 1/2 of the Maximum Militia Pool Size."
                        Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                        NonLTImage += 19

                        ' The current size is scaled by 100 but not doubled. A current 15 next to
                        ' a stored maximum of 15 reads 1500 against 3000.
                        zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "currentMilitiaSize", 2)))
                        displayText = "Current Size:"
                        Me.IO_AddText(displayText, offsetY, NonLTImage, 180, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        zoneRegimeID *= 100
                        displayText = zoneRegimeID.ToString
                        Me.IO_AddText(displayText, offsetY + 160, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        displayText = "Current Size of Militia Pool" & vbNewLine & "How many troops are currently at Militia HQ or attached with Militia Units in the field."
                        Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                        NonLTImage += 19
                    End If


                    ' The id is clamped at 0, so both a missing id and 0 show Unknown without
                    ' reading the unit list.
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "nextMilitaUnitId", 2)))
                    If zoneRegimeID > 0 Then
                        ' The unit list is looked up only when there is a next unit id. Its column
                        ' 1 supplies the name shown.
                        regimeStringListId = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 170, 0, 0))
                        ' With a name, the label keeps a trailing space. The value here starts 90
                        ' past the label instead of 160.
                        displayText = "Next Unit: "
                        idString = Me.game.Data.StringListObj(regimeStringListId).GetData(0, zoneRegimeID, 1)
                    Else
                        displayText = "Next Unit:"
                        idString = "Unknown"
                    End If

                    Me.IO_AddText(displayText, offsetY, NonLTImage, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    Me.IO_AddText(idString, offsetY + 90, NonLTImage, 160, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    displayText = "Next Militia Unit" & vbNewLine & "This is the kind of Militia Unit that Militia HQ is planning to raise once they have enough Manpower and Equipment."
                    Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                    NonLTImage += 19
                End If


            End If

            '1000 unrest
            If displayMode = 11 Then
                ' The unrest, danger and fear panes are header-only, each gated by sight 12 with
                ' no minor check. Their icons below add further gates.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "unrest", 2)))

                displayText = "UNREST: " & zoneRegimeID.ToString
                If yourSightValue < 12 Then
                    displayText = "UNREST: Unknown"
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 210, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                displayText = "Unrest Score" & vbNewLine & "Ideally you do not have any Unrest in your Zone. Unrest causes drops in Happiness and can cause Unrest Events."
                Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                NonLTImage += 30
            End If

            '1010 danger
            If displayMode = 12 Then
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "danger", 2)))

                displayText = "DANGER: " & zoneRegimeID.ToString
                If yourSightValue < 12 Then
                    displayText = "DANGER: Unknown"
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 210, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                displayText = "Danger Score" & vbNewLine & "Ideally you do not have any Danger in your Zone. Danger causes drops in Happiness."
                Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                NonLTImage += 30
            End If

            '1015 fear
            If displayMode = 13 Then
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "fear", 2)))

                displayText = "FEAR: " & zoneRegimeID.ToString
                If yourSightValue < 12 Then
                    displayText = "FEAR: Unknown"
                End If
                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 210, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                displayText = "Fear Score" & vbNewLine & "Fear reduces the chance you'll be exposed to Unrest Events. It also puts a cap on your maximum Happiness score."
                Me.IO_AddEventPic(offsetY + 5, NonLTImage - 10, 260, 40, -1, displayText, -1)
                NonLTImage += 30
            End If

            '1300 bars
            If displayMode >= 50 Then
                ' counter is free here. It becomes the population count only later, in the summary
                ' list.
                counter = 0
                ' Mode 50 + n shows row n of unitSponsorLT. The loop walks every row, but only the
                ' matching one draws. The pane stays empty when that row's key in column 6 is
                ' blank or its manpower value is 0.
                Do While counter <= Me.game.Data.StringListObj(unitSponsorLT).Length

                    If displayMode = 50 + counter Then
                        ' Columns 0 to 2 hold the label and icon source that the icon loop uses.
                        ' Here the header and the intelligence match are built from column 6
                        ' alone.
                        idString = Me.game.Data.StringListObj(unitSponsorLT).Data(counter, 0)
                        text = Me.game.Data.StringListObj(unitSponsorLT).Data(counter, 1)
                        value = CInt(Val(Me.game.Data.StringListObj(unitSponsorLT).Data(counter, 2)))
                        text3 = Me.game.Data.StringListObj(unitSponsorLT).Data(counter, 3)
                        temp2 = CInt(Val(Me.game.Data.StringListObj(unitSponsorLT).Data(counter, 4)))
                        maxType = CInt(Val(Me.game.Data.StringListObj(unitSponsorLT).Data(counter, 5)))
                        sponsorKey = Me.game.Data.StringListObj(unitSponsorLT).Data(counter, 6)


                        displayText = ""
                        If sponsorKey.Length > 0 Then
                            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, sponsorKey, 2)))
                            If zoneRegimeID > 0 Then
                                ' The header is the key in upper case followed by the value, so a
                                ' key abc with value 5 reads ABC: 5.
                                displayText = sponsorKey.ToUpper & ": " & zoneRegimeID.ToString
                                Me.IO_AddText(displayText, offsetY - 2, NonLTImage, 270, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                                NonLTImage += 30

                                counter2 = 0
                                Do While counter2 <= Me.game.Data.StringListObj(intellignecLT).Length
                                    ' Lists the intelligence lines for this pane. A row of
                                    ' intellignecLT qualifies when column 0 is the owning regime
                                    ' id, column 1 is this zone, column 4 is 0 and column 3 is at
                                    ' least 9. Column 5 must also equal the pane's key, ignoring
                                    ' case. Column 2 is drawn in small font, 14 apart.
                                    If CInt(Val(Me.game.Data.StringListObj(intellignecLT).Data(counter2, 0))) = zoneSightValue Then
                                        If CInt(Val(Me.game.Data.StringListObj(intellignecLT).Data(counter2, 1))) = zone Then
                                            graphicNumeric25 = 0

                                            facilityState = CInt(Val(Me.game.Data.StringListObj(intellignecLT).Data(counter2, 4)))
                                            If facilityState = 0 Then
                                                ' wtf is reused here as scratch; its zone setting is
                                                ' not read again.
                                                wtf = CInt(Val(Me.game.Data.StringListObj(intellignecLT).Data(counter2, 3)))
                                                If wtf >= 9 Then
                                                    idString = Me.game.Data.StringListObj(intellignecLT).Data(counter2, 5)
                                                    ' Column 5 must have at least two characters before
                                                    ' it is compared.
                                                    If idString.Length > 1 And idString.ToLower = sponsorKey.ToLower Then
                                                        displayText = Me.game.Data.StringListObj(intellignecLT).Data(counter2, 2)
                                                        Me.IO_AddText(displayText, offsetY - 4, NonLTImage, 290, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                                                        ' Each matching line takes 14, so six lines add 84
                                                        ' below the header.
                                                        NonLTImage += 14
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    counter2 += 1
                                Loop

                            End If
                        End If

                    End If
                    counter += 1
                Loop
            End If


            'HQ
            graphic = Me.CheckGetEventByLib("SE_Present", 544, 0, 0)
            ' The summary list has three columns starting at 493 and stepping 232. Each column
            ' holds rows 51 apart, starting at 18.
            offsetY = 493
            ' The same event id goes to every list row and icon. Only the ZONEDETAIL value passed
            ' with it differs.
            NonLTImage = 18
            If yourSightValue >= 2 Then
                ' zoneRegimeID keeps this city level for the upgrade text below. Under sight 2 it
                ' is not set here, and the upgrade text is skipped for the same reason.
                zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "city", 2)))
                If zoneRegimeID > 0 Then
                    displayText = Me.Helper_GetString(StringSe1.CityLevel, zoneRegimeID)
                    displayText = displayText & "(" & Trim(Me.game.HandyFunctionsObj.GetRomanNumerical(zoneRegimeID)) & ")"
                Else
                    displayText = "No city"
                End If
            Else
                displayText = "Unknown"
            End If
            ' The owner-coloured block marks the row of the open pane.
            If displayMode = 1 Then
                ' The highlight block is 173 wide in the first column, 175 in the second and 177
                ' in the third, always starting 6 left and 9 above the row.
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 173, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If
            Me.IO_AddText(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            displayText = "The city level."
            If yourSightValue >= 2 Then
                displayText = displayText & vbNewLine
                ' States the population needed for the next level, whose roman numeral is the
                ' current level + 1. At level 8 or above, the whole text is replaced.
                displayText = displayText & "To upgrade to level " & Trim(Me.game.HandyFunctionsObj.GetRomanNumerical(zoneRegimeID + 1)) & " you need at least "
                ' A level of 2 gives "To upgrade to level" plus the roman form of 3 plus "you need
                ' at least 50.000 population." The clamp rules out negatives, and 8 or more is
                ' replaced below, so only 0 to 7 reach this chain.
                If zoneRegimeID = 0 Then
                    displayText = displayText & "1"
                End If
                If zoneRegimeID = 1 Then
                    displayText = displayText & "25.000"
                End If
                If zoneRegimeID = 2 Then
                    displayText = displayText & "50.000"
                End If
                If zoneRegimeID = 3 Then
                    displayText = displayText & "100.000"
                End If
                If zoneRegimeID = 4 Then
                    displayText = displayText & "200.000"
                End If
                If zoneRegimeID = 5 Then
                    displayText = displayText & "325.000"
                End If
                If zoneRegimeID = 6 Then
                    displayText = displayText & "550.000"
                End If

                If zoneRegimeID = 7 Then
                    displayText = displayText & "1.000.000"
                End If
                displayText = displayText & " population."

                If zoneRegimeID >= 8 Then
                    displayText = "The city is at maximum level."
                End If
            End If
            ' The ZONEDETAIL and n arguments match the key read for the display mode. Each list
            ' row and icon therefore corresponds to pane n.
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 1, 0)

            NonLTImage += 51

            'list
            '010 pop
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "pop", 2)))
            ' lastTurn is the truckLT figure for the same key. Every list delta is the current
            ' value minus that figure.
            lastTurn = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "pop", 2)))
            ' counter keeps the raw population count from here on. The happiness, loyalty, culture
            ' and culture-type rows test it, and so do the militancy, unrest, danger and fear
            ' icons. Nothing may reuse counter until those are done.
            counter = zoneRegimeID

            zoneRegimeID *= 100
            lastTurn *= 100
            ' The difference is taken after both sides are scaled by 100, so the change is in the
            ' same units as the value. A stored 120 against 118 shows 12.000 with an up arrow and
            ' 200.
            difference = zoneRegimeID - lastTurn
            displayText = zoneRegimeID.ToString
            If zoneRegimeID >= 1000 Then
                displayText = Left(displayText, displayText.Length - 3) & "." & Right(displayText, 3)
            End If
            If displayMode = 2 Then
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 173, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If
            ' Sight below 3 replaces the number. The Unknown test below then suppresses the arrow
            ' and the delta as well.
            If yourSightValue < 3 Then
                displayText = "Unknown"
            End If

            If displayText = "Unknown" Then
                Me.IO_AddText(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                textWidth = Me.IO_AddTextAndReturnWidth(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular)
                If canSee = True Then
                    ' The arrow goes 10 past the measured text width and the number 30 past it.
                    ' This needs the real width from IO_AddTextAndReturnWidth, not the
                    ' per-character estimate used in the detail panes. Only a nonzero change draws
                    ' its number, as an absolute value.
                    If difference < 0 Then
                        deltaImg = k2
                    ElseIf difference > 0 Then
                        deltaImg = k1
                    Else
                        deltaImg = k3
                    End If
                    ' The arrow picture is 15 by 15, drawn 4 below the text row with no tooltip
                    ' text.
                    Me.IO_AddEventPic(offsetY + 10 + textWidth, NonLTImage + 4, 15, 15, deltaImg, "", -1)
                    If difference <> 0 Then
                        ' Only the magnitude is printed and the arrow gives the direction, so a
                        ' change of -300 shows the k2 picture and 300.
                        Me.IO_AddText(Math.Abs(difference).ToString, offsetY + 30 + textWidth, NonLTImage, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                End If
            End If
            displayText = "Population" & vbNewLine & "Represents the populace of the zone. They are not under your direct command."

            ' Log lines are appended to the tooltip only when the log text is longer than one
            ' character.
            idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.PopChange, "")
            If idString.Length > 1 Then
                displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
            End If
            ' Every list row uses a tooltip area 68 left of its text, 220 wide and 50 high,
            ' matching the 51 row step.
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 2, 0)

            NonLTImage += 51

            '020 workers
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "worker", 2)))
            lastTurn = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "worker", 2)))
            ' maxType keeps the raw worker count for the rows and icons that follow. The sponsor
            ' icon loop further down overwrites maxType, so any new use of the worker count must
            ' come before that loop.
            maxType = zoneRegimeID

            zoneRegimeID *= 100
            lastTurn *= 100
            difference = zoneRegimeID - lastTurn
            displayText = zoneRegimeID.ToString
            If zoneRegimeID >= 1000 Then
                displayText = Left(displayText, displayText.Length - 3) & "." & Right(displayText, 3)
            End If
            ' Workers need sight 6. A minor owner gets n/a regardless of sight, which replaces
            ' Unknown.
            If yourSightValue < 6 Then
                displayText = "Unknown"
            End If
            If pressCommunist = True Then
                displayText = "n/a"
            End If

            If displayMode = 3 Then
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 173, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If

            ' Both placeholder texts skip the width measurement and the change arrow.
            If displayText = "Unknown" Or displayText = "n/a" Then
                Me.IO_AddText(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                textWidth = Me.IO_AddTextAndReturnWidth(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular)
                If canSee = True Then
                    If difference < 0 Then
                        deltaImg = k2
                    ElseIf difference > 0 Then
                        deltaImg = k1
                    Else
                        deltaImg = k3
                    End If
                    Me.IO_AddEventPic(offsetY + 10 + textWidth, NonLTImage + 4, 15, 15, deltaImg, "", -1)
                    If difference <> 0 Then
                        Me.IO_AddText(Math.Abs(difference).ToString, offsetY + 30 + textWidth, NonLTImage, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                End If
            End If
            displayText = "Workers" & vbNewLine & "You need workers to labour in your public assets."

            idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.WorkerChange, "")
            If idString.Length > 1 Then
                displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
            End If
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 3, 0)

            ' The second column starts at 725, 232 right of the first, and its rows restart at 18.
            offsetY += 232
            NonLTImage = 18

            'get regime status
            '030 incorporated
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "occupationMode", 2)))
            temp = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "publicBudget", 2)))
            displayText = "Incorporated"
            ' After the clamp, 0 and every value other than 1 show Incorporated.
            If zoneRegimeID = 1 Then
                displayText = "Unincorporated"
            End If
            If displayMode = 4 Then
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 175, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If
            ' The list row needs only sight 8 and does not check esurveillance. It can therefore
            ' show a status that the regime pane reports as Unknown.
            If yourSightValue < 8 Then
                displayText = "Unknown"
            End If
            If pressCommunist = True Then
                displayText = "n/a"
            End If
            ' This row never draws an arrow or delta, and its tooltip carries no log lines.
            Me.IO_AddText(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            displayText = "An Incorporated Zones is fully integrated in your Regime. An Unincorporated Zone does not impact your Regime Levels, pays much less Tax and keeps its local culture."
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 4, 0)
            NonLTImage += 51


            '040 hap
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "popHapiness", 2)))
            lastTurn = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "popHapiness", 2)))
            difference = zoneRegimeID - lastTurn
            ' The label is the Hapiness string for the value, and the number goes on the second
            ' line in brackets, as in the rows that follow.
            displayText = Me.Helper_GetString(StringSe1.Hapiness, zoneRegimeID)
            idString = " (" & zoneRegimeID.ToString & ")"
            If yourSightValue < 3 Then
                displayText = "Unknown"
            End If
            If pressCommunist = True Then
                displayText = "n/a"
            End If
            ' No population turns happiness into n/a. This runs after the sight and minor checks,
            ' so it overrides whatever they set.
            If counter < 1 Then
                displayText = "n/a"
            End If
            If displayMode = 5 Then
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 175, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If
            If displayText = "Unknown" Or displayText = "n/a" Then
                Me.IO_AddText(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                ' The label sits 8 above the row and the bracketed value 8 below. The arrow and
                ' delta are lowered 9 to line up with the value.
                Me.IO_AddText(displayText, offsetY, NonLTImage - 8, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                textWidth = Me.IO_AddTextAndReturnWidth(idString, offsetY, NonLTImage + 8, 170, IO_ColNr.Black, IO_FontNr.Regular)
                If canSee = True Then
                    If difference < 0 Then
                        deltaImg = k2
                    ElseIf difference > 0 Then
                        deltaImg = k1
                    Else
                        deltaImg = k3
                    End If
                    Me.IO_AddEventPic(offsetY + 10 + textWidth, NonLTImage + 4 + 9, 15, 15, deltaImg, "", -1)
                    If difference <> 0 Then
                        Me.IO_AddText(Math.Abs(difference).ToString, offsetY + 30 + textWidth, NonLTImage + 9, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                End If
            End If
            ' The tooltip is fixed text plus any log lines. It does not repeat the value.
            displayText = "Population happiness"

            idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.PopHapinessChange, "")
            If idString.Length > 1 Then
                displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
            End If
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 5, 0)
            NonLTImage += 51

            '050 workers  hap
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "workerHapiness", 2)))
            lastTurn = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "workerHapiness", 2)))
            difference = zoneRegimeID - lastTurn
            displayText = Me.Helper_GetString(StringSe1.Hapiness, zoneRegimeID)
            idString = " (" & zoneRegimeID.ToString & ")"
            If yourSightValue < 6 Then
                displayText = "Unknown"
            End If
            If pressCommunist = True Then
                displayText = "n/a"
            End If
            ' maxType here is the raw worker count set in the workers row.
            If maxType < 1 Then
                displayText = "n/a"
            End If
            If displayMode = 6 Then
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 175, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If
            If displayText = "Unknown" Or displayText = "n/a" Then
                Me.IO_AddText(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                Me.IO_AddText(displayText, offsetY, NonLTImage - 8, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                textWidth = Me.IO_AddTextAndReturnWidth(idString, offsetY, NonLTImage + 8, 170, IO_ColNr.Black, IO_FontNr.Regular)
                If canSee = True Then
                    If difference < 0 Then
                        deltaImg = k2
                    ElseIf difference > 0 Then
                        deltaImg = k1
                    Else
                        deltaImg = k3
                    End If
                    Me.IO_AddEventPic(offsetY + 10 + textWidth, NonLTImage + 4 + 9, 15, 15, deltaImg, "", -1)
                    If difference <> 0 Then
                        Me.IO_AddText(Math.Abs(difference).ToString, offsetY + 30 + textWidth, NonLTImage + 9, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                End If
            End If
            displayText = "Worker happiness"

            idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.WorkerHapinessChange, "")
            If idString.Length > 1 Then
                displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
            End If
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 6, 0)

            ' The third column starts at 957, and its rows restart at 18.
            offsetY += 232
            NonLTImage = 18

            '060 culture
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "culture", 2)))
            lastTurn = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "culture", 2)))
            difference = zoneRegimeID - lastTurn
            displayText = Me.Helper_GetString(StringSe1.Culture, zoneRegimeID)
            idString = " (" & zoneRegimeID.ToString & ")"
            If yourSightValue < 7 Then
                displayText = "Unknown"
            End If
            If pressCommunist = True Then
                displayText = "n/a"
            End If
            ' Culture becomes n/a only when there are neither population nor workers.
            If counter < 1 And maxType < 1 Then
                displayText = "n/a"
            End If

            If displayMode = 7 Then
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 177, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If
            If displayText = "Unknown" Or displayText = "n/a" Then
                Me.IO_AddText(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                Me.IO_AddText(displayText, offsetY, NonLTImage - 8, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                textWidth = Me.IO_AddTextAndReturnWidth(idString, offsetY, NonLTImage + 8, 170, IO_ColNr.Black, IO_FontNr.Regular)
                If canSee = True Then
                    If difference < 0 Then
                        deltaImg = k2
                    ElseIf difference > 0 Then
                        deltaImg = k1
                    Else
                        deltaImg = k3
                    End If
                    Me.IO_AddEventPic(offsetY + 10 + textWidth, NonLTImage + 4 + 9, 15, 15, deltaImg, "", -1)
                    If difference <> 0 Then
                        Me.IO_AddText(Math.Abs(difference).ToString, offsetY + 30 + textWidth, NonLTImage + 9, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                End If
            End If
            ' Unlike the rows around it, the culture row adds no log lines to its tooltip.
            displayText = "The civilisation level of the population"
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 7, 0)
            NonLTImage += 51

            '070 t.l
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "popLoyalty", 2)))
            lastTurn = Math.Max(0, CInt(Me.game.Data.StringListObj(truckLT).GetData2(0, zone, 1, "popLoyalty", 2)))
            difference = zoneRegimeID - lastTurn
            ' Loyalty uses the Hapiness string set, the same as both happiness rows.
            displayText = Me.Helper_GetString(StringSe1.Hapiness, zoneRegimeID)
            idString = " (" & zoneRegimeID.ToString & ")"
            If yourSightValue < 3 Then
                displayText = "Unknown"
            End If
            If pressCommunist = True Then
                displayText = "n/a"
            End If
            ' Like population happiness, loyalty needs population. Workers alone do not keep it
            ' from reading n/a.
            If counter < 1 Then
                displayText = "n/a"
            End If
            If displayMode = 8 Then
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 177, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If
            If displayText = "Unknown" Or displayText = "n/a" Then
                Me.IO_AddText(displayText, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                Me.IO_AddText(displayText, offsetY, NonLTImage - 8, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                textWidth = Me.IO_AddTextAndReturnWidth(idString, offsetY, NonLTImage + 8, 170, IO_ColNr.Black, IO_FontNr.Regular)
                If canSee = True Then
                    If difference < 0 Then
                        deltaImg = k2
                    ElseIf difference > 0 Then
                        deltaImg = k1
                    Else
                        deltaImg = k3
                    End If
                    Me.IO_AddEventPic(offsetY + 10 + textWidth, NonLTImage + 4 + 9, 15, 15, deltaImg, "", -1)
                    If difference <> 0 Then
                        Me.IO_AddText(Math.Abs(difference).ToString, offsetY + 30 + textWidth, NonLTImage + 9, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                End If
            End If
            displayText = "Population loyalty"

            idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.PopLoyaltyChange, "")
            If idString.Length > 1 Then
                displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
            End If
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 8, 0)
            NonLTImage += 51

            '080 culture trad fert
            '060 zone culture type
            zoneRegimeID = CInt(Val(Me.game.Data.StringListObj(zoneSettingsLT).GetData(0, zone, 9)))
            ' The name is column 4 of the cultureLT row that matches the zone's culture id
            ' exactly, the same lookup as in the culture-type pane.
            idString = Me.game.Data.StringListObj(cultureLT).GetData(StringlistGetDataEnum.ByNameExact, zoneRegimeID, 4)
            If zoneRegimeID < 1 Then
                idString = "None"
            End If
            ' Culture names are cut to 16 characters plus '.' to fit the list column.
            If idString.Length > 16 Then
                idString = Left(idString, 16) & "."
            End If
            ' Truncation runs before the None and Unknown overrides. Both are shorter than 16
            ' characters and are shown in full.
            If counter < 1 Then
                idString = "None"
            End If
            If yourSightValue < 3 Then
                idString = "Unknown"
            End If
            If displayMode = 9 Then
                Me.IO_AddTemporaryPic(offsetY - 6, NonLTImage - 9, 177, 42, "shadow/random/whiteblock3.png", backcolor, 0)
            End If
            ' This row has no arrow or delta, and its tooltip has no log lines.
            Me.IO_AddText(idString, offsetY, NonLTImage, 170, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            displayText = "Population Culture Type"
            Me.IO_AddEventPic(offsetY - 68, NonLTImage - 10, 220, 50, -1, displayText, graphic, "ZONEDETAIL", 9, 0)


            ' This starts the icon column. Each qualifying icon first advances offsetY by 50, so
            ' the first drawn icon sits at 438. An icon whose score is 0 or not visible takes no
            ' slot, and the rest close up.
            offsetY = 388
            ' Every icon shares NonLTImage 163. Only offsetY advances between icons, by 50 for
            ' each icon drawn.
            NonLTImage = 163

            '070 militancy
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "militancy", 2)))
            ' The militancy icon needs population, while the unrest, danger and fear icons accept
            ' population or workers.
            If zoneRegimeID > 0 And yourSightValue >= 10 And counter > 0 Then
                offsetY += 50
                ' The militancy condition has no minor check, so a minor owner with population and
                ' sight 10 still shows this icon.
                deltaImg = Me.game.Data.FindEventPic("", 14, "SE_Present")
                displayText = "Militancy level = " & zoneRegimeID.ToString
                idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.MilitancyChange, "")
                If idString.Length > 1 Then
                    displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
                End If
                If displayMode = 10 Then
                    ' The highlight is 42 square, starting 1 before the 40 icon in each direction,
                    ' so it frames the icon by 1 on every side.
                    Me.IO_AddTemporaryPic(offsetY - 1, NonLTImage - 1, 42, 42, "shadow/random/whiteblock3.png", backcolor, 0)
                End If
                Me.IO_AddEventPic(offsetY, NonLTImage, 40, 40, deltaImg, displayText, graphic, "ZONEDETAIL", 10, 0)
            End If

            '080 unrest
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "unrest", 2)))
            If zoneRegimeID > 0 And yourSightValue >= 12 And pressCommunist = False And (counter > 0 Or maxType > 0) Then
                offsetY += 50
                deltaImg = Me.game.Data.FindEventPic("", 15, "SE_Present")
                displayText = "Unrest level = " & zoneRegimeID.ToString
                idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.Unrestchange, "")
                If idString.Length > 1 Then
                    displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
                End If
                If displayMode = 11 Then
                    Me.IO_AddTemporaryPic(offsetY - 1, NonLTImage - 1, 42, 42, "shadow/random/whiteblock3.png", backcolor, 0)
                End If
                Me.IO_AddEventPic(offsetY, NonLTImage, 40, 40, deltaImg, displayText, graphic, "ZONEDETAIL", 11, 0)
            End If

            '090 danger
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "danger", 2)))
            ' The danger icon needs sight 14 and the fear icon 16. The unrest icon and the danger
            ' and fear panes need 12.
            If zoneRegimeID > 0 And yourSightValue >= 14 And pressCommunist = False And (counter > 0 Or maxType > 0) Then
                offsetY += 50
                deltaImg = Me.game.Data.FindEventPic("", 16, "SE_Present")
                displayText = "Danger level = " & zoneRegimeID.ToString
                idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.DangerChange, "")
                If idString.Length > 1 Then
                    displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
                End If
                If displayMode = 12 Then
                    Me.IO_AddTemporaryPic(offsetY - 1, NonLTImage - 1, 42, 42, "shadow/random/whiteblock3.png", backcolor, 0)
                End If
                Me.IO_AddEventPic(offsetY, NonLTImage, 40, 40, deltaImg, displayText, graphic, "ZONEDETAIL", 12, 0)
            End If

            '095 fear
            zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, "fear", 2)))
            If zoneRegimeID > 0 And yourSightValue >= 16 And pressCommunist = False And (counter > 0 Or maxType > 0) Then
                offsetY += 50
                deltaImg = Me.game.Data.FindEventPic("", 25, "SE_Present")
                displayText = "Fear level = " & zoneRegimeID.ToString
                idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.FearChange, "")
                If idString.Length > 1 Then
                    displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
                End If
                If displayMode = 13 Then
                    Me.IO_AddTemporaryPic(offsetY - 1, NonLTImage - 1, 42, 42, "shadow/random/whiteblock3.png", backcolor, 0)
                End If
                Me.IO_AddEventPic(offsetY, NonLTImage, 40, 40, deltaImg, displayText, graphic, "ZONEDETAIL", 13, 0)
            End If

            '100 extra caslt buildings
            counter2 = 0
            ' Sponsor icons have no sight or minor gate. Any positive value under a row's key
            ' shows its icon, even to a viewer with sight 0.
            Do While counter2 <= Me.game.Data.StringListObj(unitSponsorLT).Length

                idString = Me.game.Data.StringListObj(unitSponsorLT).Data(counter2, 0)
                text = Me.game.Data.StringListObj(unitSponsorLT).Data(counter2, 1)
                value = CInt(Val(Me.game.Data.StringListObj(unitSponsorLT).Data(counter2, 2)))
                text3 = Me.game.Data.StringListObj(unitSponsorLT).Data(counter2, 3)
                temp2 = CInt(Val(Me.game.Data.StringListObj(unitSponsorLT).Data(counter2, 4)))
                maxType = CInt(Val(Me.game.Data.StringListObj(unitSponsorLT).Data(counter2, 5)))
                sponsorKey = Me.game.Data.StringListObj(unitSponsorLT).Data(counter2, 6)


                displayText = ""
                If sponsorKey.Length > 0 Then
                    zoneRegimeID = Math.Max(0, CInt(Me.game.Data.StringListObj(manpowerLT).GetData2(0, zone, 1, sponsorKey, 2)))
                    If zoneRegimeID > 0 Then
                        offsetY += 50
                        ' Each sponsor row supplies its own icon: column 1 is the picture library
                        ' and column 2 the picture number.
                        deltaImg = Me.game.Data.FindEventPic("", value, text)
                        ' The tooltip starts with column 0 as the label, so a row labelled Name
                        ' with value 3 reads "Name = 3".
                        displayText = idString & " = " & zoneRegimeID.ToString
                        ' idString is reused for the log text only after the label has been built
                        ' from it.
                        idString = Me.Helper_GetLogsOfZoneForType(zoneSightValue, zone, LogType.None, sponsorKey)
                        ' Sponsor logs are fetched by key with LogType.None, not with a fixed log
                        ' type.
                        If idString.Length > 1 Then
                            displayText = displayText & vbNewLine & "Changes:" & vbNewLine & idString
                        End If
                        ' 50 + counter2 must stay the same index that the detail branch for mode
                        ' 50 and up reads. A click here then opens the pane for this row.
                        If displayMode = 50 + counter2 Then
                            Me.IO_AddTemporaryPic(offsetY - 1, NonLTImage - 1, 42, 42, "shadow/random/whiteblock3.png", backcolor, 0)
                        End If
                        Me.IO_AddEventPic(offsetY, NonLTImage, 40, 40, deltaImg, displayText, graphic, "ZONEDETAIL", 50 + counter2, 0)
                    End If
                End If
                counter2 += 1
            Loop


            'regime of the selected hex
            temp = Me.game.Data.MapObj(0).HexObj(Me.game.SelectX, Me.game.SelectY).Regime
            zoneRegimeID = -1
            ' A Regime of -1 leaves zoneRegimeID at -1 and avoids indexing RegimeObj with it.
            If temp > -1 Then
                zoneRegimeID = Me.game.Data.RegimeObj(temp).id
            End If

            'add zone selection
            Me.game.Data.TempVar(2) = Me.game.SelectX
            ' TempVar(2) and TempVar(3), from which the zone was read at the top, now receive the
            ' current selection, so a later call reads the selected hex.
            Me.game.Data.TempVar(3) = Me.game.SelectY
            ' The raw id kept in zoneSelectionLT is turned into a StringListObj index only here.
            zoneRegimeID2 = Me.game.HandyFunctionsObj.GetStringListByID(zoneSelectionLT)
            ' These writes sit inside the sight branch. A viewer with sight -1 who is not the
            ' owner leaves both the stored selection and TempVar unchanged.
            Me.game.Data.StringListObj(zoneRegimeID2).SetData(0, "X", 1, Me.game.SelectX, True)
            Me.game.Data.StringListObj(zoneRegimeID2).SetData(0, "Y", 1, Me.game.SelectY, True)
            Me.game.Data.StringListObj(zoneRegimeID2).SetData(0, "ZONE", 1, zone, True)


            offsetY = 1132
            ' Buttons stack at offsetY 1132, starting at 6 and stepping 35, so only buttons
            ' actually added take a slot.
            NonLTImage = 6

            '1000
            If Me.Helper_IsDebug = True AndAlso (zoneSightValue = Me.game.Data.RegimeObj(Me.game.Data.Turn).id Or Me.game.Data.FOWOn = False And Me.game.Data.ShrowdOn = False And Me.Helper_IsDebug = True) Then
                ' Inside the parentheses, And binds tighter than Or. The debug button therefore
                ' shows to the owner, or to anyone when fog of war and shroud are both off, and
                ' only in debug mode.
                graphic = Me.CheckGetEventByLib("SE_Present", 108, 0, 0)
                ' Every button sends CHOICE with the zone number as its value and uses the same
                ' 144 width.
                Me.IO_AddButton("More (debug)", offsetY, NonLTImage, 144, "CHOICE", zone, 0, "Go to the zone dashboard page", graphic, 2)
                NonLTImage += 35
            End If

            'change slot
            If zoneSightValue = Me.game.Data.RegimeObj(Me.game.Data.Turn).id Then
                ' CHANGE SHQ compares the owner id with the viewing regime's id directly, so it
                ' does not depend on categoryID or on sight.
                graphic = Me.CheckGetEventByLib("SE_Present", 571, 0, 0)
                Me.IO_AddButton("CHANGE SHQ", offsetY, NonLTImage, 144, "CHOICE", zone, 0, "Go change the SHQ this Zone belongs too", graphic, 2)
                NonLTImage += 35
            End If

            '1010 produce 
            If temp3 > -1 AndAlso zoneSightValue = Me.game.Data.RegimeObj(Me.game.Data.Turn).id Then
                ' PRODUCE UNIT and COLONIZE appear together or not at all. Both need a temp3 above
                ' -1 and ownership by the viewing regime.
                graphic = Me.CheckGetEventByLib("SE_Present", 521, 0, 0)
                Me.IO_AddButton("PRODUCE UNIT", offsetY, NonLTImage, 144, "CHOICE", zone, 0, "Go produce a new OOB", graphic, 2)
                NonLTImage += 35

                '1020 colonize
                graphic = Me.CheckGetEventByLib("SE_Present", 551, 0, 0)
                ' COLONIZE takes the next 35 slot, directly after PRODUCE UNIT.
                Me.IO_AddButton("COLONIZE", offsetY, NonLTImage, 144, "CHOICE", zone, 0, "Send colonists to zone", graphic, 2)
                NonLTImage += 35

            End If

        End If

    End Sub

End Class
