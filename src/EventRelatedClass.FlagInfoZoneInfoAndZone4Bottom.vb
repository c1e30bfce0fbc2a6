' Builds the map GUI's hex info panels: a flag banner for a hex's owner, a governor or leader
' portrait with a caption for its zone, and the bottom zone panel that combines these with regime
' info. Small helpers render signed deltas as icon-plus-number and collect zone log lines. Each
' panel finds the zone of the hex in TempVar(2)/TempVar(3) through CheckLibVarHex and reads that
' zone's row from SE_Data list 123, where column 8 is the owner's regime id. CheckRegimeSlot then
' maps that owner to a regime slot. Recon values are looked up for the regime whose turn it is,
' and turning fog of war off lifts them to 9999 so every visibility threshold passes.
' Hardcoded_Flag_Info and Hardcoded_Gui_Zone4_Bottom start with IO_AddClear but
' Helper_Hardcoded_Zone_Info does not, so it only adds to a screen that its caller has already
' cleared.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Draws the flag panel for the hex at TempVar(2)/TempVar(3). A fixed banner image always goes
    ''' first. The owner's two banner sprites, its symbol and an ownership tooltip follow only when
    ''' the owner name shown for the selected hex is known.
    ''' </summary>
    Public Sub Hardcoded_Flag_Info(feedback As Integer)
        Dim stringlistName As String = "SE_Data"
        Dim listnr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 123, 0, 0))
        Dim listhexext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 275, 0, 0))
        Dim listRegimes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 143, 0, 0))
        Dim listIOevents As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim listPresentScreens As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim usep, uset, regid As Integer
        Dim regnr, maxrecon, currRecon As Integer
        Dim zsnx, zsny As Integer
        Dim t2, t5, zslib, zssnr As Integer
        Dim zs4 As Integer
        Dim slot As Integer
        Dim myRegId As Integer
        Dim id, sheetId As Integer
        Dim zoneBelongsToHex As Boolean
        Dim usePic As Integer
        Dim useText As String
        Dim useMouseOverText As String

        ' zslib is the zone library entry for the hex; its row in list 123 gives the zone data,
        ' with column 8 read into zs4 as the zone owner's regime id.
        zslib = CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), stringlistName, "Zones")
        zsnx = game.Data.StringListObj(listnr).GetData(0, zslib, 1)
        zsny = game.Data.StringListObj(listnr).GetData(0, zslib, 2)
        zssnr = CInt(Val(game.Data.StringListObj(listnr).GetData(0, zslib, 6)))
        useMouseOverText = game.Data.StringListObj(listnr).GetData(0, zslib, 7)
        zs4 = CInt(Val(game.Data.StringListObj(listnr).GetData(0, zslib, 8)))
        slot = CheckRegimeSlot(zs4, 0, 0, 0)
        regnr = -1
        uset = -1
        sheetId = game.Data.TempVar(2)
        id = game.Data.TempVar(3)
        myRegId = game.Data.RegimeObj(game.Data.Turn).id

        slot = CheckRegimeSlot(zs4, 0, 0, 0)
        ' The hex's own owner is taken from the map separately from the zone owner, so the two can
        ' differ.
        regnr = game.Data.MapObj(0).HexObj(sheetId, id).Regime
        If regnr > -1 Then uset = game.Data.RegimeObj(regnr).id
        ' Exits with nothing drawn when the hex has no owner, when its owner sits in regime slot
        ' 0, or when that regime's id is below 1.
        If regnr < 1 Or uset < 1 Then Exit Sub
        zoneBelongsToHex = False
        ' currently both same condition, but do we always assign "None" regim to zone if it's Unknown on a hex in fow?
        If zs4 < 1 Or slot < 0 Then
            ' When the zone has no owner id, or that id resolves to no slot, the hex owner stands
            ' in for it; zoneBelongsToHex then suppresses the separate "Zone belongs to" line.
            zoneBelongsToHex = True
            zs4 = uset
            slot = regnr
        End If
        maxrecon = CInt(Val(game.Data.StringListObj(listhexext).GetData3(0, myRegId, 1, zs4, 2, "recon", 3)))
        Dim useRecon As Boolean
        useRecon = True
        If sheetId > -1 Then
            If game.Data.MapObj(0).HexObj(sheetId, id).MaxRecon > 0 Then useRecon = False
            If game.Data.MapObj(0).HexObj(sheetId, id).LastLT(game.Data.Turn) > -1 Then useRecon = False
            If game.Data.FOWOn = False Then useRecon = False
        Else
            useRecon = False
        End If

        ' Clears earlier IO output so the banner and flags are drawn onto an empty panel.
        IO_AddClear()

        'banner itself
        usePic = game.Data.FindEventPic("", 27, "SE_Present")
        ' The neutral background banner is drawn in white at full alpha before any check on the
        ' owner's name, so it shows even when the owner is unknown.
        IO_AddEventPic(0, 0, 154, 255, 255, 255, 255, usePic)

        currRecon = CInt(Val(game.Data.StringListObj(listhexext).GetData3(0, myRegId, 1, uset, 2, "recon", 3)))
        t5 = CInt(Val(game.Data.StringListObj(listhexext).GetData3(0, myRegId, 1, uset, 2, "dipClear", 3)))

        Dim useAllowance As Boolean
        useAllowance = True
        ' The owner name is looked up for game.SelectX/SelectY rather than the TempVar hex;
        ' "unclear" or "unknown" in any letter case hides the flags and tooltip.
        useMouseOverText = Helper_GetOwnerNameForGuiDisplay(game.SelectX, game.SelectY)
        If LCase(useMouseOverText) = "unclear" Then useAllowance = False
        If LCase(useMouseOverText) = "unknown" Then useAllowance = False
        If regnr = -1 Then useAllowance = False
        If useAllowance Then
            useMouseOverText = ""
            If regnr > -1 Then
                useMouseOverText = "Hex belongs to " & game.Data.RegimeObj(regnr).Name & "."
            End If
            ' Only a zone with its own owner adds a second line, e.g. "Hex belongs to A." newline
            ' "Zone belongs to B.".
            If slot > -1 And zoneBelongsToHex = False Then
                If useMouseOverText.Length > 1 Then
                    useMouseOverText &= vbCrLf
                End If
                useMouseOverText &= "Zone belongs to " & game.Data.RegimeObj(slot).Name & "."
            End If

            If regnr > -1 Then
                ' regnr is at least 1 whenever this point is reached, so the flag sprites below
                ' always use the hex owner's slot, even when the zone has a different owner.
                slot = regnr
            End If

            zssnr = game.Data.RegimeObj(slot).BannerSpriteNr
            ' Sprite numbers are offset by 1000 before being passed to IO_AddEventPic; both banner
            ' layers share the same box and differ only in sprite and colour set (Red/Green/Blue,
            ' then Red2/Green2/Blue2).
            IO_AddEventPic(15, 0, 124, game.Data.RegimeObj(slot).Red, game.Data.RegimeObj(slot).Green, game.Data.RegimeObj(slot).Blue, 255, zssnr + 1000)
            zssnr = game.Data.RegimeObj(slot).BannerSpriteNr2
            IO_AddEventPic(15, 0, 124, game.Data.RegimeObj(slot).Red2, game.Data.RegimeObj(slot).Green2, game.Data.RegimeObj(slot).Blue2, 255, zssnr + 1000)

            zssnr = game.Data.RegimeObj(slot).SymbolSpriteNr
            ' The symbol is placed inside the banner at 40,40 in an 80-pixel box, tinted with the
            ' third colour set.
            IO_AddEventPic(40, 40, 80, game.Data.RegimeObj(slot).Red3, game.Data.RegimeObj(slot).Green3, game.Data.RegimeObj(slot).Blue3, 255, zssnr + 1000)
            ' A last entry without an image (-1) covers the banner area, 124 by 220 from x 15, and
            ' carries the ownership text as its mouse-over.
            IO_AddEventPic(15, 0, 124, 220, -1, useMouseOverText, -1)
        End If
    End Sub
    ''' <summary>
    ''' Adds a portrait, background and caption for the leader of the zone at TempVar(2)/TempVar(3).
    ''' Mode 7 shows the zone governor and mode 10 the owning regime's leader. Separate branches
    ''' handle a foreign zone and a zone of the regime whose turn it is.
    ''' </summary>
    Public Sub Helper_Hardcoded_Zone_Info(usePresentEventPicID As Integer)
        ' usePresentEventPicID = 7: governor
        ' usePresentEventPicID = 10: regimelord

        Dim stringlistName As String = "SE_Data"
        Dim listnr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 123, 0, 0))
        Dim listhexext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 275, 0, 0))
        Dim listgens As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 288, 0, 0))
        Dim listMap As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 210, 0, 0))
        Dim listHexes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 160, 0, 0))
        Dim listrel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 287, 0, 0))
        Dim listgold As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 148, 0, 0))
        Dim listdef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 144, 0, 0))
        Dim listtechs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 149, 0, 0))
        Dim listCrisis As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 166, 0, 0))
        Dim listGovernors As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 196, 0, 0))
        Dim listCultures As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 204, 0, 0))
        Dim listregs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 143, 0, 0))
        Dim listExtra As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 297, 0, 0))
        Dim listUnits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 306, 0, 0))
        Dim listPersonas As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 310, 0, 0))
        Dim listIOevents As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim listPresentScreens As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim locnr As Integer
        Dim usep, uset, regid As Integer
        Dim regnr, maxrecon, currRecon As Integer
        Dim zsnx, zsny As Integer
        Dim t2, t5, zslib, zssnr As Integer
        Dim zs4 As Integer
        Dim slot As Integer
        Dim id, sheetId As Integer
        Dim usePic As Integer
        Dim useText As String
        Dim useMouseOverText As String
        Dim useGovernor As String
        Dim useGovernorTitle As String
        Dim hexx, hexy As Integer
        Dim useHex As Integer
        Dim zoneBelongsToHex As Boolean
        Dim ruler, persona As Integer
        Dim myRegId As Integer
        Dim backgroundId As Integer
        Dim picSuffix As String
        Dim firstname, surname As String
        Dim okok As Integer
        Dim tempList1, tempList2 As SimpleList

        ' The zone row is read from the same list and columns as in the flag panel.
        zslib = CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), stringlistName, "Zones")
        zsnx = game.Data.StringListObj(listnr).GetData(0, zslib, 1)
        zsny = game.Data.StringListObj(listnr).GetData(0, zslib, 2)
        zssnr = CInt(Val(game.Data.StringListObj(listnr).GetData(0, zslib, 6)))
        useMouseOverText = game.Data.StringListObj(listnr).GetData(0, zslib, 7)
        zs4 = CInt(Val(game.Data.StringListObj(listnr).GetData(0, zslib, 8)))
        slot = CheckRegimeSlot(zs4, 0, 0, 0)
        locnr = -1
        If zssnr > 0 Then locnr = game.HandyFunctionsObj.GetLocationByID(zssnr)
        myRegId = game.Data.RegimeObj(game.Data.Turn).id

        regid = -1
        t2 = -1
        t5 = -1
        ' t2/t5 temporarily hold the hex owner's slot and id, used only for the fallback just
        ' below.
        If game.Data.MapObj(0).HexObj(game.Data.TempVar(2), game.Data.TempVar(3)).Regime > -1 Then
            t2 = game.Data.MapObj(0).HexObj(game.Data.TempVar(2), game.Data.TempVar(3)).Regime
            t5 = game.Data.RegimeObj(t2).id
        End If

        ' A hex outside any zone with no zone owner takes the hex owner's id, but slot is not
        ' recomputed and keeps the result for the original zs4.
        If zslib < 1 And zs4 < 1 And t5 > 0 Then
            zs4 = t5
        End If

        ' Governor mode needs a real zone and leader mode needs an owner id; otherwise nothing is
        ' added.
        If zslib < 1 And usePresentEventPicID = 7 Then Exit Sub
        If zs4 < 1 And usePresentEventPicID = 10 Then Exit Sub
        ' ruler is column 1 of the regime row; 1 shows a governor in mode 7, 2 or more shows the
        ' leader caption, and 4 forces an unknown leader further down.
        ruler = CInt(Val(game.Data.StringListObj(listregs).GetData(0, zs4, 1)))

        ' currRecon is the viewing regime's recon on this zone, taken from list 288 and keyed by
        ' zslib; uset is recon on the owning regime, taken from list 275 and keyed by zs4.
        currRecon = CInt(Val(game.Data.StringListObj(listgens).GetData3(0, myRegId, 1, zslib, 2, "recon", 3)))
        Dim currSpy As Integer
        currSpy = CInt(Val(game.Data.StringListObj(listgens).GetData3(0, myRegId, 1, zslib, 2, "spies", 3)))

        uset = CInt(Val(game.Data.StringListObj(listhexext).GetData3(0, myRegId, 1, zs4, 2, "recon", 3)))
        t5 = CInt(Val(game.Data.StringListObj(listhexext).GetData3(0, myRegId, 1, zs4, 2, "dipClear", 3)))

        ' With fog of war off, both recon levels become 9999, so the uset >= 2 and currRecon > 0
        ' checks below always pass.
        If game.Data.FOWOn = False Then
            currRecon = 9999
            uset = 9999
        End If
        Dim useRecon As Boolean
        useRecon = True
        If game.Data.MapObj(0).HexObj(game.Data.TempVar(2), game.Data.TempVar(3)).MaxRecon > 0 Then useRecon = False
        If game.Data.MapObj(0).HexObj(game.Data.TempVar(2), game.Data.TempVar(3)).LastLT(game.Data.Turn) > -1 Then useRecon = False
        If game.Data.FOWOn = False Then useRecon = False
        ' Exits when the hex has no MaxRecon, has no LastLT entry for this turn's regime, and fog
        ' of war is on, i.e. for hexes the viewer has never seen.
        If useRecon Then
            Exit Sub
        End If

        ' Regime row column 2 gives a unit row, whose column 1 gives a persona row, whose column 6
        ' becomes persona; persona later decides whether a portrait is drawn.
        t2 = CInt(Val(game.Data.StringListObj(listregs).GetData(0, zs4, 2)))
        usep = CInt(Val(game.Data.StringListObj(listUnits).GetData(0, t2, 1)))
        persona = CInt(Val(game.Data.StringListObj(listPersonas).GetData(0, usep, 6)))
        ' Foreign branch, taken whenever the zone owner's slot is not the regime whose turn it is,
        ' including an unresolved slot of -1.
        If slot <> game.Data.Turn Then
            tempList1 = Nothing
            tempList2 = Nothing
            ' Both lists are set to Nothing right before they are passed, so the asset
            ' presentation for zslib starts from fresh list variables.
            ExecMakeAssetPresentation(stringlistName, 0, -1, zslib, "", False, False, False, False, False, False, False, tempList1, tempList2, False, False, False)
            If usePresentEventPicID = 7 Or usePresentEventPicID = 10 Then
                ' A governor is only looked up with a zone, a known owner slot and positive zone
                ' recon. Any other mode 7 or mode 10 case looks up the leader through zs4, and
                ' only when regime recon is at least 2.
                If usePresentEventPicID = 7 And ruler = 1 Then
                    If zslib > 0 And slot > -1 And currRecon > 0 Then
                        regid = Helper_GetCharacterId(game.Data.RegimeObj(slot).id, 10, zslib, 0, -1)
                    Else
                        regid = -1
                    End If
                Else
                    If game.Data.Turn = slot Then
                        regid = -2
                    Else
                        If uset >= 2 Then
                            regid = Helper_GetCharacterId(zs4, 11, zs4, 0, -1)
                        Else
                            regid = -1
                        End If
                    End If
                End If
            End If
            ' The overrides are applied after the lookup, so any one of them turns a found
            ' character back into -1 ("unknown"); mode 3 with ruler above 1 leaves after the asset
            ' presentation and before any picture is added.
            If ruler = 4 Then regid = -1
            If uset < 1 And usePresentEventPicID = 10 Then regid = -1
            If currRecon < 0 And usePresentEventPicID = 7 Then regid = -1
            If ruler > 1 And usePresentEventPicID = 3 Then Exit Sub

            usePic = game.Data.FindEventPic("", usePresentEventPicID, "SE_Present")
            ' The present-screen picture matching the mode id fills the 1280 box as the background
            ' for everything added after it.
            IO_AddEventPic(0, 0, 1280, usePic)
            ' Recon of exactly 1 with no persona shows the unknown portrait: for example uset 1
            ' and persona 0 give persona 1 and regid 0, which passes the check below and lands in
            ' the unknown branch.
            If uset = 1 And persona < 1 Then
                persona = 1
                regid = 0
            End If
            ' A portrait needs either a persona or a character id of 0 or more.
            If regid <> -3 AndAlso (persona > 0 Or regid > -1) Then
                If usePresentEventPicID = 7 Or usePresentEventPicID = 10 Then
                    If regid > 0 Then
                        backgroundId = CInt(Val(game.Data.StringListObj(listGovernors).GetData(0, regid, 12)))
                        picSuffix = game.Data.StringListObj(listCultures).GetData(0, backgroundId, 1)
                        useGovernor = game.Data.StringListObj(listGovernors).GetData(0, regid, 2)
                        firstname = game.Data.StringListObj(listGovernors).GetData(0, regid, 3)
                        surname = game.Data.StringListObj(listGovernors).GetData(0, regid, 4)

                        useGovernorTitle = Helper_GetCharacterJobTitle(regid, False, False)
                        useText = firstname & " " & surname

                        backgroundId = CheckGetEventByLib("SE_Present", 531, 0, 0)
                        ' Inside this branch slot never equals the current turn, so backgroundId
                        ' ends up -1 unless debug mode is on.
                        If slot <> game.Data.Turn And Helper_IsDebug() = False Then
                            backgroundId = -1
                        End If
                        ' The character portrait is keyed by CHARID; its tooltip reads "This is
                        ' the <job title>:" then a new line and the first name and surname.
                        Helper_AddPortraitUdsCode(regid, 13, 16, 100, 100, game.Data.RegimeObj(game.Data.Turn).id, 0, "CHARID", regid, backgroundId, False, "This is the " & useGovernorTitle & ":" & vbCrLf & useText & ".", "", 0, 0)
                    ElseIf regid = -1 Or regid = 0 Then
                        ' Ids -1 and 0 both show the generic unknown face; -2 shows the "you"
                        ' face.
                        picSuffix = "shadow/faces200/unknown.png"
                        Helper_AddPortraitUdsCode(-1, 13, 16, 100, 100, game.Data.RegimeObj(game.Data.Turn).id, 0, "", -1, backgroundId, False, "You do not know who is the leader", picSuffix, 0, 0)
                    ElseIf regid = -2 Then
                        picSuffix = "shadow/faces200/you.png"
                        Helper_AddPortraitUdsCode(-1, 13, 16, 100, 100, game.Data.RegimeObj(game.Data.Turn).id, 0, "", -1, backgroundId, False, "You do not know who is the leader", picSuffix, 0, 0)
                    End If
                End If
                If usePresentEventPicID = 7 Or usePresentEventPicID = 10 Then
                    ' Governor caption: three lines, "Governor", first name and surname, or
                    ' "Unknown" / "governor" when no character id above 0 was found.
                    If usePresentEventPicID = 7 And ruler = 1 Then
                        If regid > 0 Then
                            firstname = game.Data.StringListObj(listGovernors).GetData(0, regid, 3)
                            surname = game.Data.StringListObj(listGovernors).GetData(0, regid, 4)
                            useText = "Governor"
                            useText = useText & vbCrLf & firstname & vbCrLf & surname
                        Else
                            useText = "Unknown" & vbCrLf & "governor"
                        End If
                        IO_AddText(useText, 11, 124, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    End If
                    ' Mode 10 always uses the leader caption, and so does mode 7 when ruler is 2
                    ' or more; its title is regime column 10, defaulting to "Leader".
                    If (usePresentEventPicID = 10 Or ruler >= 2) Then
                        If regid > 0 Then
                            firstname = game.Data.StringListObj(listGovernors).GetData(0, regid, 3)
                            surname = game.Data.StringListObj(listGovernors).GetData(0, regid, 4)
                            useText = game.Data.StringListObj(listregs).GetData(0, zs4, 10)
                            If useText = "" Then
                                useText = "Leader"
                            End If
                            useText = useText & vbCrLf & firstname & vbCrLf & surname
                        Else
                            useText = "Unknown" & vbCrLf & "leader"
                        End If
                        IO_AddText(useText, 11, 124, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    End If
                End If
            End If
        End If

        ' Own-zone branch: taken when the zone owner is the regime whose turn it is.
        If slot = game.Data.Turn Then
            If slot <> -1 Then
                tempList2 = Nothing
                tempList1 = Nothing
                ExecMakeAssetPresentation(stringlistName, 0, -1, zslib, "", False, False, False, False, False, False, False, tempList2, tempList1, False, False, False)

                ' Here mode 7 looks up the own governor without any recon check, and other modes
                ' set -2 ("you"). When zslib is 0 or less, regid stays at its starting -1.
                If zslib > 0 And slot > -1 Then
                    If usePresentEventPicID = 7 Then
                        regid = Helper_GetCharacterId(game.Data.RegimeObj(slot).id, 10, zslib, 0, -1)
                    Else
                        regid = -2
                    End If
                End If
                ' okok receives the result of CheckGetEventByLib for SE_Present event 108.
                okok = CheckGetEventByLib("SE_Present", 108, 0, 0)

                usePic = game.Data.FindEventPic("", usePresentEventPicID, "SE_Present")
                IO_AddEventPic(0, 0, 1280, usePic)

                If usePresentEventPicID = 7 Then
                    If regid > 0 Then
                        picSuffix = game.Data.StringListObj(listCultures).GetData(0, backgroundId, 1)
                        useGovernor = game.Data.StringListObj(listGovernors).GetData(0, regid, 2)
                        firstname = game.Data.StringListObj(listGovernors).GetData(0, regid, 3)
                        surname = game.Data.StringListObj(listGovernors).GetData(0, regid, 4)
                        useGovernorTitle = Helper_GetCharacterJobTitle(regid, False, False)
                        useText = firstname & " " & surname
                        backgroundId = CInt(Val(game.Data.StringListObj(listGovernors).GetData(0, regid, 12)))
                        picSuffix = game.Data.StringListObj(listCultures).GetData(0, backgroundId, 1)
                        backgroundId = CheckGetEventByLib("SE_Present", 531, 0, 0)
                        ' The own governor's portrait tooltip starts with "This is your" where the
                        ' foreign one says "This is the".
                        Helper_AddPortraitUdsCode(regid, 13, 16, 100, 100, game.Data.RegimeObj(game.Data.Turn).id, 0, "CHARID", regid, backgroundId, False, "This is your " & useGovernorTitle & ":" & vbCrLf & useText & ".", "", 0, 0)
                    ElseIf regid = -1 Then
                        ' In governor mode, -1 means no governor was found for the own zone, so
                        ' the vacant face prompts for an appointment; regid 0 adds no portrait
                        ' here.
                        picSuffix = "shadow/faces200/vacant.png"
                        Helper_AddPortraitUdsCode(-1, 13, 16, 100, 100, game.Data.RegimeObj(game.Data.Turn).id, 0, "", -1, backgroundId, False, "You still need to appoint a leader", picSuffix, 0, 0)
                    End If
                ElseIf usePresentEventPicID = 10 AndAlso regid = -2 Then
                    picSuffix = "shadow/faces200/you.png"
                    Helper_AddPortraitUdsCode(-1, 13, 16, 100, 100, game.Data.RegimeObj(game.Data.Turn).id, 0, "", -1, backgroundId, False, "You are the leader", picSuffix, 0, 0)
                End If
                If usePresentEventPicID = 7 Then
                    If regid > 0 Then
                        firstname = game.Data.StringListObj(listGovernors).GetData(0, regid, 3)
                        surname = game.Data.StringListObj(listGovernors).GetData(0, regid, 4)
                        useText = "Governor"
                        useText = useText & vbCrLf & firstname & vbCrLf & surname
                    Else
                        ' Without a governor the own-zone caption is only "Governor", with no
                        ' unknown marker.
                        useText = "Governor"
                    End If
                    IO_AddText(useText, 11, 124, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                End If

                If usePresentEventPicID = 10 Then
                    useText = game.Data.StringListObj(listregs).GetData(0, zs4, 10)
                    ' Only the first letter is upper-cased, and the empty-title default comes
                    ' after it and stays lower case. For example, title "king" and name "Empire"
                    ' give "You,", "King", "of the", "Empire" on four lines.
                    useText = Left(useText, 1).ToUpper & Mid(useText, 2)
                    If useText = "" Then useText = "leader"
                    useText = "You," & vbCrLf & useText & vbCrLf
                    useText &= "of the" & vbCrLf
                    firstname = game.Data.StringListObj(listregs).GetData(0, zs4, 8)
                    If firstname = "" Then firstname = "nation"
                    useText &= firstname
                    IO_AddText(useText, 11, 124, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a 15x15 trend icon at tx,ty: event pic 8 for a rise, 9 for a fall, 11 for no change.
    ''' Non-zero deltas add their absolute value as text to the right of the icon.
    ''' </summary>
    Public Sub Helper_AddDeltaTextAndGraphic(tx As Integer, ty As Integer, t5 As Integer, Optional useMouseOverText As String = "", Optional whiteColor As Boolean = False)
        Dim useText As String
        Dim imagenr As Integer
        Dim myColor As IO_ColNr

        useText = ""
        ' A mouse-over of one character or less is dropped, so the icon gets no tooltip.
        If useMouseOverText.Length > 1 Then
            useText = useMouseOverText
        End If
        myColor = IO_ColNr.Black
        If whiteColor Then myColor = IO_ColNr.White

        If t5 < 0 Then
            imagenr = game.Data.FindEventPic("", 9, "SE_Present")
            IO_AddEventPic(tx, ty, 15, 15, imagenr, useText, -1)
            ' The sign is carried by the icon, so for t5 = -3 the text is "3" next to pic 9.
            IO_AddText(Math.Abs(t5).ToString, tx + 15, ty, 100, myColor, IO_FontNr.Small, False, False, False, False)
        ElseIf t5 > 0 Then
            imagenr = game.Data.FindEventPic("", 8, "SE_Present")
            IO_AddEventPic(tx, ty, 15, 15, imagenr, useText, -1)
            IO_AddText(Math.Abs(t5).ToString, tx + 15, ty, 100, myColor, IO_FontNr.Small, False, False, False, False)
        Else
            imagenr = game.Data.FindEventPic("", 11, "SE_Present")
            IO_AddEventPic(tx, ty, 15, 15, imagenr, useText, -1)
        End If

    End Sub
    ''' <summary>
    ''' Encodes a delta for a UDS table cell as "&lt;pic database id&gt;#&lt;absolute value&gt;", or
    ''' just the id when the delta is zero.
    ''' </summary>
    Public Function Helper_GiveUdsTableDeltaTextAndGraphic(t5 As Integer) As String
        Dim picNr As Integer
        Dim picDbId As Integer
        ' Before round 2 the result is Nothing, not an empty string, so callers must allow for it.
        If game.Data.Round >= 2 Then
            Dim useText As String = ""
            If t5 < 0 Then
                picNr = game.Data.FindEventPic("", 9, "SE_Present")
            ElseIf t5 > 0 Then
                picNr = game.Data.FindEventPic("", 8, "SE_Present")
            Else
                picNr = game.Data.FindEventPic("", 11, "SE_Present")
            End If
            ' The present-screen index from FindEventPic is turned into the picture's database id
            ' through EventPicNr, because the encoded text refers to that id.
            picDbId = game.Data.EventPicNr(picNr)

            If t5 <> 0 Then
                ' For example t5 = -4 gives the database id of pic 9, then "#4"; t5 = 0 gives only
                ' the id of pic 11.
                useText &= picDbId.ToString & "#" & Math.Abs(t5).ToString
            Else
                useText &= picDbId.ToString        ' without "#0"
            End If
            Return useText
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects bullet lines ("• " plus the description in column 2) from SE_Data log list 167 for
    ''' one regime id (column 0), zone number (column 1) and log type (column 4), joined by CrLf.
    ''' Returns an empty string when no row matches.
    ''' </summary>
    Public Function Helper_GetLogsOfZoneForType(regId As Integer, zoneNr As Integer, useLog As LogType, Optional customKey As String = "") As String
        Dim listLog As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))
        Dim zoneBySheet As Boolean
        Dim sortDescription, detailedDescription, useHighKey As String
        Dim logType2 As LogType
        Dim useResult As String
        useResult = ""
        detailedDescription = ""
        Dim i As Integer
        ' The upper bound is Length itself, so the loop visits Length + 1 rows.
        For i = 0 To game.Data.StringListObj(listLog).Length
            If CInt(Val(game.Data.StringListObj(listLog).Data(i, 0))) = regId Then
                If CInt(Val(game.Data.StringListObj(listLog).Data(i, 1))) = zoneNr Then
                    zoneBySheet = False

                    logType2 = CInt(Val(game.Data.StringListObj(listLog).Data(i, 4)))

                    If useLog = logType2 Then zoneBySheet = True

                    If zoneBySheet Then
                        ' Entries of type None are filtered further: priority in column 3 must be
                        ' below 9, and the key in column 5 must be longer than one character and
                        ' equal customKey, ignoring case.
                        If logType2 = LogType.None Then
                            Dim priority As Integer = CInt(Val(game.Data.StringListObj(listLog).Data(i, 3)))
                            If priority < 9 Then

                                ' custom key
                                useHighKey = game.Data.StringListObj(listLog).Data(i, 5)
                                ' An empty customKey therefore never matches, because a key that
                                ' passes the length test cannot equal "".
                                If useHighKey.Length > 1 And useHighKey.ToLower = customKey.ToLower Then
                                    detailedDescription = game.Data.StringListObj(listLog).Data(i, 2)
                                    If useResult.Length > 0 Then useResult &= vbCrLf
                                    useResult &= "• " & detailedDescription
                                End If

                            End If
                        Else
                            ' not important, always show everything on the zone description
                            detailedDescription = game.Data.StringListObj(listLog).Data(i, 2)
                            ' Every other type adds each matching row, in list order.
                            If useResult.Length > 0 Then useResult &= vbCrLf
                            useResult &= "• " & detailedDescription
                        End If

                    End If
                End If
            End If
        Next
        Return useResult
    End Function

    ''' <summary>
    ''' Builds the bottom zone panel for the hex in TempVar(2)/TempVar(3). It clears the IO output,
    ''' stores the zone id as a hidden value and adds the leader panel. The regime info is then
    ''' shown only when the viewer is judged to know enough about the owner.
    ''' </summary>
    Public Sub Hardcoded_Gui_Zone4_Bottom(feedback As Integer)
        Dim stringlistName As String = "SE_Data"
        Dim listnr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 123, 0, 0))
        Dim listHexes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 160, 0, 0))
        Dim listrel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 287, 0, 0))
        Dim listgold As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 148, 0, 0))
        Dim listdef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 144, 0, 0))
        Dim listtechs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 149, 0, 0))
        Dim listCrisis As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 166, 0, 0))
        Dim listGovernors As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 196, 0, 0))
        Dim listCultures As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 204, 0, 0))
        Dim listMap As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 210, 0, 0))
        Dim listSpecialData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 255, 0, 0))
        Dim listhexext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 275, 0, 0))
        Dim listgens As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 288, 0, 0))
        Dim listregs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 143, 0, 0))
        Dim listZoneData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 289, 0, 0))
        Dim listUnits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 306, 0, 0))
        Dim listlog As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 167, 0, 0))
        Dim listIOevents As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim listPresentScreens As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim locnr, uzpicnr, uzpictype As Integer
        Dim usep, uset, regid As Integer
        Dim regnr, maxrecon, currRecon As Integer
        Dim zsnx, zsny As Integer
        Dim t2, t5, zslib, zssnr As Integer
        Dim zs4 As Integer
        Dim slot As Integer
        Dim id, sheetId As Integer
        Dim usePic, lostone As Integer
        Dim useText, useKey As String
        Dim useMouseOverText As String
        Dim useGovernor As String
        Dim useGovernorTitle As String
        Dim hexx, hexy As Integer
        Dim useHex As Integer
        Dim t5delta As Integer
        Dim t5deltaText As String
        Dim rus12, rus13, rus14, rus15 As Integer
        Dim uz16, uz17, uz2222, uz2223 As Integer
        Dim zoneBelongsToHex As Boolean
        Dim specData As Integer
        Dim actFocusRegime As Integer
        Dim ruler, persona As Integer
        Dim culture As Integer
        Dim curHex As Integer
        Dim bgcolor As IO_ColNr
        Dim useColor As Color
        Dim myRegId As Integer

        zslib = CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), stringlistName, "Zones")
        zsnx = game.Data.StringListObj(listnr).GetData(0, zslib, 1)
        zsny = game.Data.StringListObj(listnr).GetData(0, zslib, 2)
        zssnr = CInt(Val(game.Data.StringListObj(listnr).GetData(0, zslib, 6)))
        useMouseOverText = game.Data.StringListObj(listnr).GetData(0, zslib, 7)
        zs4 = CInt(Val(game.Data.StringListObj(listnr).GetData(0, zslib, 8)))
        slot = CheckRegimeSlot(zs4, 0, 0, 0)
        locnr = -1
        ' locnr is the location named in zone column 6, if any.
        If zssnr > 0 Then locnr = game.HandyFunctionsObj.GetLocationByID(zssnr)
        rus15 = -1
        If locnr > -1 Then rus15 = game.Data.LocObj(locnr).HQ
        bgcolor = IO_ColNr.White
        useColor = Color.FromArgb(100, 255, 255, 0)
        If slot > -1 Then
            useColor = Color.FromArgb(200, game.Data.RegimeObj(slot).Red, game.Data.RegimeObj(slot).Green, game.Data.RegimeObj(slot).Blue)
        End If

        regid = -1
        If zslib > 0 And slot > -1 Then
            regid = Helper_GetCharacterId(game.Data.RegimeObj(slot).id, 10, zslib, 0, -1)
        End If

        ' A ZONEDETAIL UDS value of 1 or more sets interfaceCue to 3; rus13 itself is overwritten
        ' further down.
        rus13 = CInt(Val(CheckUDSKey("ZONEDETAIL", "", 0, 0)))
        If rus13 < 1 Then
            rus13 = 1
        Else
            game.EditObj.interfaceCue = 3
        End If

        ' The clear must come before Helper_Hardcoded_Zone_Info, which adds to the output without
        ' clearing it.
        IO_AddClear()

        ' The zone library id is stored as hidden value "ZONE" with the panel output.
        IO_AddHidden("ZONE", zslib)

        Helper_Hardcoded_Zone_Info(10)

        rus13 = game.Data.FindEventPic("", 8, "SE_Present")
        rus14 = game.Data.FindEventPic("", 9, "SE_Present")
        rus15 = game.Data.FindEventPic("", 11, "SE_Present")
        currRecon = -1
        t2 = 0
        actFocusRegime = 0
        t5 = 0
        ' Only an owner id of exactly -1 falls back to the owner of the selected map hex
        ' (SelectX/SelectY), and in that case slot is replaced too.
        If zs4 = -1 Then
            t2 = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime
            slot = t2
            If t2 > -1 Then zs4 = game.Data.RegimeObj(t2).id
        End If
        If zs4 > 0 Then
            ' t5 receives regime column 1, and actFocusRegime is the recon the regime whose turn
            ' it is holds on that owner.
            t5 = CInt(Val(game.Data.StringListObj(listregs).GetData(0, zs4, 1)))
            actFocusRegime = CInt(Val(game.Data.StringListObj(listhexext).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, zs4, 2, "recon", 3)))
        End If
        ' A hex with no LastLT entry for this turn's regime resets recon to 0, but the own-zone
        ' and no-fog overrides that follow still raise it to 9999.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LastLT(game.Data.Turn) = -1 Then
            currRecon = -1
            actFocusRegime = 0
        End If
        If slot = game.Data.Turn Then
            currRecon = 9999
            actFocusRegime = 9999
        End If
        If game.Data.FOWOn = False Then
            currRecon = 9999
            actFocusRegime = 9999
        End If

        Dim extendedDescription As Boolean
        extendedDescription = False
        ' A hex with MaxRecon above 0 counts as at least level 1. For example, an unseen hex with
        ' MaxRecon 2 goes 0 then 1, so the foreign regime info below is still shown.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon > 0 And actFocusRegime < 1 Then
            actFocusRegime = 1
        End If
        ' Foreign owners need a resolved slot and recon above 0 before their regime info appears;
        ' the viewer's own regime is always shown.
        If game.Data.Turn <> slot Then
            If slot <> -1 Then
                If actFocusRegime > 0 Then
                    game.EventRelatedObj.Helper_Regime_Info_For_Bottom(slot)
                End If
            End If
        Else
            game.EventRelatedObj.Helper_Regime_Info_For_Bottom(slot)
        End If
    End Sub

End Class
