' Builds the lower zone panel for the selected hex and applies the asset orders pushed from it on
' the previous draw. The one method first reads the pushed UDS keys and changes the asset records
' in the string lists: mode, nationalization, or cancelled construction with items returned to the
' zone's HQ location. It then works out recon and visibility, gathers the zone's assets into a
' list sorted public first, and draws up to 14 asset icons with scroll arrows. Below that it draws
' either hex terrain facts or the focused asset's details and order buttons, and then the
' right-hand action buttons. Selection and scroll state pass between draws through game.SelectX/Y,
' game.Data.TempVar(2)/(3), the HEXVIEW and ASSETSCROLLZONE present keys and
' game.EditObj.interfaceCue.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Every visible element comes from IO_Add* calls made after the IO_AddClear further down. The
    ''' early Exit Sub branches therefore leave a panel that holds only the hidden fields added
    ''' before them.
    ''' </summary>
    Public Sub Hardcoded_Gui_Zone_Bottom(ByVal feedback As Integer)
        Dim recordID, infoType, kind, amount, effectValue, integrityValue, tempLID, owner As Integer
        Dim tip As SimpleList
        Dim tip2 As SimpleList
        Dim assetCount, curAssetID As Integer
        Dim scrollRequested As Boolean
        Dim scrollZone, assetPic, assetType, assetZone, posX, posY, basePicID As Integer
        Dim scrollDown As Boolean
        Dim scrollUp As Boolean
        Dim butW, butX, butY, butW2, butZ As Integer
        Dim hexX, hexY As Integer
        Dim selectColor As IO_ColNr
        Dim constructionPic, credits, assetID, scrollStart, zoneNr As Integer
        ' All string lists and hex lib vars below are looked up in this library, so the column
        ' numbers used throughout refer to its tables.
        Dim libLoc As String = "SE_Data"
        Dim libStringListID, firstShown As Integer
        Dim allowedToSee2 As Boolean
        Dim problemRow, reconLevel2, hexRegimeId, hexRegime, viewMode, rowNr, underConstruction, focusAsset As Integer
        Dim cityHex As Boolean
        Dim nation As Boolean
        Dim listNr, lastShown, maxLevel, hqZoneID, hLocID, position As Integer
        Dim txt As String
        Dim ownerFlag, picSize, assetMode As Integer
        Dim colors As System.Drawing.Color
        Dim lt_id, reconLevelLT, systemRegime, integrity As Integer
        Dim sValue As String
        Dim txt2 As String
        Dim customName As String
        Dim focusX, focusY, maxlines, hqNr As Integer
        Dim ioListID, presentListID, presentStringListID As Integer
        Dim listID1, listID2, listID3, listID4, listID5, listID6, listID7, listID8, listID9 As Integer
        Dim listID11, listID12, listID13, listID15, listID16, listID17, listID18, listID19, listID20 As Integer
        Dim reconLevelHere, tempVal, tempVal2, tempVal3, popTotal, popHap, cnt2 As Integer
        Dim cancelX, cancelY As Integer
        Dim lightMining, heavyMining, heavyMiningReserve, itemsScavenge, freeFolk, perk, lightMiningDiscovery As Integer
        Dim rain, temperature, hexName, artifactType, artifactQty, artifactDiscovered As Integer
        Dim landResource, landMiningLevel As Integer
        Dim scrollTarget As Integer
        Dim drawX, drawY, rightPictureID As Integer
        Dim zoneName As String
        Dim lid, reconLevel, systemRegimeId, zoneLocNr As Integer
        Dim publicPass As Integer
        Dim comeBack As Boolean
        Dim lifePoints, assetIntegrity As Integer
        Dim turnsLeft As String
        Dim tempColor As System.Drawing.Color
        Dim downArrowPic, upArrowPic, delegated, natCost, damage, delegateLibID, buttonState, production, cityX, cityY As Integer
        Dim constructionTurns As String
        Dim publicType, upkeep As Integer
        Dim fontHere As IO_FontNr
        Dim lineHeight As Integer
        Dim liste1, liste4, liste2, liste8 As SimpleStringList
        Dim hasMining As Boolean
        Dim liste11, liste6, liste10 As SimpleStringList
        Dim barColor As System.Drawing.Color
        Dim cost, startX, startY As Integer
        Dim liste3 As SimpleStringList
        Dim logLoc, errorState, zoneHqID, zoneLoc As Integer

        'general preparation
        listID1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 382, 0, 0))
        ' Each list number comes from a library-relative ID passed through CheckStringlistID and
        ' GetStringListByID, and is then used as an index into game.Data.StringListObj. Looking up
        ' the same ID again yields the same index.
        listID2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 381, 0, 0))
        listID3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 123, 0, 0))
        listID4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 160, 0, 0))
        listID5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 148, 0, 0))
        listID16 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 241, 0, 0))
        listID8 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 144, 0, 0))
        listID6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 149, 0, 0))
        listID9 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 166, 0, 0))
        listID11 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 196, 0, 0))
        listID13 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 204, 0, 0))
        listID3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 123, 0, 0))
        listID4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 160, 0, 0))
        listID5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 148, 0, 0))
        listID8 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 144, 0, 0))
        listID6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 149, 0, 0))
        listID9 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 166, 0, 0))
        listID11 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 196, 0, 0))
        listID13 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 204, 0, 0))
        listID15 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 210, 0, 0))
        listID17 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 361, 0, 0))
        listID18 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 362, 0, 0))
        listID7 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 150, 0, 0))
        ' These two stay as unresolved IDs because CheckKey and ExecKey take them in that form.
        ' presentStringListID is resolved from presentListID further down for direct GetData
        ' calls.
        ioListID = CheckStringlistID("SE_IO", 158, 0, 0)
        presentListID = CheckStringlistID("SE_Present", 165, 0, 0)

        ' The zone ID comes from the "Zones" lib var of the hex held in TempVar(2)/(3). The
        ' listID3 row whose column 0 is that ID then supplies column 1, the regime column 2, the
        ' HQ location ID in column 6, the display name in column 7 and lt_id in column 8.
        lid = CInt(CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), libLoc, "Zones"))
        zoneLocNr = CInt(game.Data.StringListObj(listID3).GetData(0, lid, 1))
        systemRegimeId = CInt(game.Data.StringListObj(listID3).GetData(0, lid, 2))
        hqZoneID = CInt(Val(game.Data.StringListObj(listID3).GetData(0, lid, 6)))
        zoneName = game.Data.StringListObj(listID3).GetData(0, lid, 7)
        lt_id = CInt(Val(game.Data.StringListObj(listID3).GetData(0, lid, 8)))
        ' systemRegime is the regime slot for lt_id. It is compared to game.Data.Turn to decide
        ' ownership, and -1 later ends the method when no hex owner can take its place.
        systemRegime = CheckRegimeSlot(lt_id, 0, 0, 0)

        hexRegime = -1
        hexRegimeId = -1
        listID19 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 275, 0, 0))
        listID20 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 288, 0, 0))
        listID12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libLoc, 143, 0, 0))

        ' Defaults: -1 means nothing known about the zone. The two counters stay 0 unless the
        ' lookups below find entries.
        reconLevel = -1
        reconLevelHere = 0
        reconLevelLT = 0
        If lid > 0 And lt_id > 0 Then
            ' GetData3 finds the row whose columns 0, 1 and 2 match the viewing regime's id, the
            ' zone or lt_id, and the key word, and returns column 3. Val turns a missing entry
            ' into 0.
            reconLevel = CInt(Val(game.Data.StringListObj(listID20).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, lid, 2, "recon", 3))) 'active recon
            reconLevelHere = CInt(Val(game.Data.StringListObj(listID20).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, lid, 2, "spies", 3))) 'spies
            reconLevelLT = CInt(Val(game.Data.StringListObj(listID19).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, lt_id, 2, "recon", 3))) 'recon values
        End If

        ' A LastLT of -1 for the viewing regime means the hex has no record for it. The zone recon
        ' read above is then discarded.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LastLT(game.Data.Turn) = -1 Then
            reconLevel = -1
            reconLevelLT = 0
        End If

        ' 9999 clears every recon threshold used below, such as the >= 5 test for showing assets.
        ' Owning the zone or playing without fog therefore shows everything.
        If systemRegime = game.Data.Turn Then reconLevel = 9999
        If game.Data.FOWOn = False Then
            reconLevel = 9999
            reconLevelLT = 9999
        End If
        ' allowedToSee2 gates the integrity bars and the delivery and upkeep breakdown. It is true
        ' only for the zone's own regime or with both fog and shroud off, and the detail view
        ' later also sets it when the player owns the asset's hex.
        allowedToSee2 = False
        If game.Data.Turn = systemRegime Then allowedToSee2 = True
        If game.Data.FOWOn = False And game.Data.ShrowdOn = False Then
            allowedToSee2 = True
        End If

        nation = False
        ' A value above 1 in column 1 of listID12 for this lt_id makes the UPKEEP and PROD fields
        ' of the detail view read "n/a".
        integrity = CInt(Val(game.Data.StringListObj(listID12).GetData(0, lt_id, 1)))
        If integrity > 1 Then nation = True

        reconLevel2 = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon
        If game.Data.FOWOn = False Then reconLevel2 = 9999
        ' Any direct recon of the hex lifts the zone level from unknown (-1) to 0 without reaching
        ' the >= 5 threshold. Assets still need their own hex recon to be listed.
        If reconLevel2 > 0 And reconLevel = -1 Then reconLevel = 0

        'retrieve info of buttons being pushed
        butX = CInt(Val(CheckUDSKey("CLOSE", "", 0, 0)))
        ' Each button key holds the column 9 ID of the asset row it acts on. A missing key gives 0
        ' through Val, so the matching handler below is skipped.
        butZ = CInt(Val(CheckUDSKey("OPER", "", 0, 0)))
        butY = CInt(Val(CheckUDSKey("MOTBALL", "", 0, 0)))
        butW = CInt(Val(CheckUDSKey("CANCEL", "", 0, 0)))
        butW2 = CInt(Val(CheckUDSKey("NATIONALIZE", "", 0, 0)))
        txt = ""

        'handle button events that were pushed for this turn's presentation
        credits = CInt(Val(game.Data.StringListObj(listID15).GetData2(0, lt_id, 1, "credits", 2)))
        ' SetData(9, id, 5, ...) writes column 5 (mode) of the row whose column 9 equals the asset
        ' ID. In the icon and detail views, -1 shows as motballed and -2 as closed or abandoned.
        If butY > 0 Then game.Data.StringListObj(listID5).SetData(9, butY, 5, -1, False) 'motball status
        If butZ > 0 Then 'oper status
            ' Returning to operation does not use a fixed code: the mode becomes column 11 of the
            ' asset type's row in listID8.
            tempVal = CInt(Val(game.Data.StringListObj(listID8).GetData(0, CInt(Val(game.Data.StringListObj(listID5).GetData(9, butZ, 1))), 11)))
            game.Data.StringListObj(listID5).SetData(9, butZ, 5, tempVal, False)
        End If
        If butX > 0 Then game.Data.StringListObj(listID5).SetData(9, butX, 5, -2, False) 'close down asset
        ' The asset takes the regime asset type from column 25 of its type (tempVal3). The price
        ' is the type's building cost in credits. Laws 302 and 304 each double it, so with both
        ' a cost of 100 takes 400 credits. Credits are not checked here; the NAT. button below
        ' gets state 1 when the same price exceeds them.
        If butW2 > 0 Then 'nationalize asset
            tempVal = CInt(Val(game.Data.StringListObj(listID5).GetData(9, butW2, 1))) 'retrieve asset type ID
            tempVal3 = CInt(Val(game.Data.StringListObj(listID8).GetData(0, tempVal, 25))) 'retrieve regime asset type ID
            game.Data.StringListObj(listID5).SetData(9, butW2, 1, tempVal3, False)
            tempVal2 = CInt(Val(game.Data.StringListObj(listID7).GetData3(0, tempVal, 1, 3, 2, "credits", 3))) 'retrieve building cost
            If game.EventRelatedObj.Helper_HasLaw(302, lt_id) = True Then tempVal2 = tempVal2 * 2
            If game.EventRelatedObj.Helper_HasLaw(304, lt_id) = True Then tempVal2 = tempVal2 * 2
            credits = credits - tempVal2 'adapt credits
            ' Half the price goes to the zone's population credit change. A 400 credit
            ' nationalization therefore adds 200 to popCredits, with CInt rounding odd halves to
            ' even.
            tempVal2 = CInt(tempVal2 / 2)
            game.Data.StringListObj(listID15).SetData2(0, lt_id, 1, "credits", 2, credits, False)
            popTotal = CInt(Val(game.Data.StringListObj(listID4).GetData2(0, lid, 1, "popCredits", 2))) 'get population credit change
            popTotal = popTotal + tempVal2 'adapt population credit change
            popHap = CInt(Val(game.Data.StringListObj(listID4).GetData2(0, lid, 1, "popHapiness", 2)))
            cnt2 = popHap
            ' CInt uses banker's rounding. Happiness 50 becomes 40 and the message reports a drop
            ' of 10, while 53 gives 42.4, stored as 42, and a drop of 11.
            popHap = CInt(popHap * 0.8) 'nationalizing reduces happiness strongly
            cnt2 = cnt2 - popHap
            game.Data.StringListObj(listID4).SetData2(0, lid, 1, "popCredits", 2, popTotal, True)
            game.Data.StringListObj(listID4).SetData2(0, lid, 1, "popHapiness", 2, popHap, True)
            txt = txt & "Asset was nationalized. Population happiness dropped with " & cnt2.ToString & " points."
        End If

        'cancel construction
        If butW > 0 Then
            ' Cancelling returns part of the build materials. It needs the asset's type, its
            ' column 7 value, the type's total build time from column 13, and the hex for the
            ' later refresh.
            tempVal = CInt(Val(game.Data.StringListObj(listID5).GetData(9, butW, 1))) 'fetch asset type
            tempVal2 = CInt(Val(game.Data.StringListObj(listID5).GetData(9, butW, 7)))
            tempVal3 = CInt(Val(game.Data.StringListObj(listID8).GetData(0, tempVal, 13))) 'total build time
            cancelX = CInt(Val(game.Data.StringListObj(listID5).GetData(9, butW, 3)))
            cancelY = CInt(Val(game.Data.StringListObj(listID5).GetData(9, butW, 4)))
            ' The recovery percentage is half the share (total − column 7) / total. With a build
            ' time of 10 and column 7 at 4, floor(100·6/10) = 60, halved to 30%. A requirement of
            ' 20 items then returns CInt(20·30/100) = 6.
            popTotal = CInt(Math.Floor(100 * (tempVal3 - tempVal2) / tempVal3))
            popTotal = CInt(popTotal / 2)
            tip2 = New SimpleList
            hLocID = -1
            ' Items can only be returned to the zone's HQ location. Without one, tip2 stays empty
            ' and the message only says the construction was cancelled.
            If hqZoneID > 0 Then hLocID = game.HandyFunctionsObj.GetLocationByID(hqZoneID)
            If hLocID > -1 Then
                ' In listID7, rows with column 0 equal to the asset type and column 1 equal to 2
                ' are item requirements: column 2 holds the item ID and column 3 the full amount.
                For rowNr = 0 To game.Data.StringListObj(listID7).Length
                    recordID = CInt(Val(game.Data.StringListObj(listID7).Data(rowNr, 0)))
                    If recordID = tempVal Then 'check if is a record for the right asset type
                        infoType = CInt(Val(game.Data.StringListObj(listID7).Data(rowNr, 1)))
                        If infoType = 2 Then
                            kind = CInt(Val(game.Data.StringListObj(listID7).Data(rowNr, 2))) 'fetch itemID
                            amount = CInt(Val(game.Data.StringListObj(listID7).Data(rowNr, 3))) 'fetch total amount needed
                            amount = CInt(amount * popTotal / 100) 'adapt the total according to the recuperation %
                            If amount > 0 Then tip2.AddWeight(kind, amount, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                Next
            End If
            txt = txt & "Construction was canceled. " 'recuperate items and present list of them to the event
            ' Builds the "Recuperated: 6x name, …" text from the item names in listID6 column 1.
            ' Each amount is also added to the HQ location's item list in the same loop.
            If tip2.Counter > -1 Then
                For rowNr = 0 To tip2.Counter
                    If rowNr = 0 Then txt = txt & "Recuperated: "
                    If rowNr > 0 Then txt = txt & ", "
                    sValue = game.Data.StringListObj(listID6).GetData(0, tip2.Id(rowNr), 1)
                    txt = txt & tip2.Weight(rowNr).ToString & "x " & sValue
                    game.Data.LocObj(hLocID).items.list.AddWeight(tip2.Id(rowNr), tip2.Weight(rowNr), 0, 0, 0, 0, 0, True, False, False)
                Next
            End If
            ' The asset row is removed only after its type, hex and progress have been read.
            ' Helper_SetLocationTypeForHex is then called for the hex it stood on.
            tempVal2 = game.Data.StringListObj(listID5).FindRow(9, butW)
            game.Data.StringListObj(listID5).RemoveRow(tempVal2)
            Helper_SetLocationTypeForHex(cancelX, cancelY, cancelX, cancelY)
        End If

        selectColor = IO_ColNr.White
        presentStringListID = game.HandyFunctionsObj.GetStringListByID(presentListID)
        ' interfaceCue is set to 3 here only when it is unset. Scrolling sets it to 3 and moving
        ' the selection to another hex sets it to 4.
        If game.EditObj.interfaceCue = 0 Then game.EditObj.interfaceCue = 3

        scrollRequested = False
        ' ASSETSCROLL holds the 1-based list position the arrows asked for. A scroll stored for a
        ' different zone in ASSETSCROLLZONE is reset to 1 so it does not carry over when the zone
        ' changes.
        scrollStart = CInt(Val(CheckUDSKey("ASSETSCROLL", "", 0, 0)))
        If scrollStart < 1 Then
            scrollStart = 1
        Else
            scrollRequested = True
            game.EditObj.interfaceCue = 3
            tempVal = CInt(Val(CheckKey(presentListID, "ASSETSCROLLZONE", 1, 0)))
            If tempVal <> lid Then scrollStart = 1
        End If
        scrollZone = CInt(Val(CheckKey(presentListID, "ASSETSCROLLZONE", 1, 0)))

        ' A clicked asset icon pushes ASSETID. The selection then moves to that asset's hex and
        ' TempVar(2)/(3) are updated, so the rest of the method and the next draw follow the
        ' asset.
        assetID = CInt(Val(CheckUDSKey("ASSETID", "", 0, 0)))
        If assetID < 0 Then assetID = 0
        If assetID > 0 Then
            zoneNr = CInt(Val(game.Data.StringListObj(listID5).GetData(9, assetID, 0))) 'fetch zone of asset
            hexX = CInt(Val(game.Data.StringListObj(listID5).GetData(9, assetID, 3))) 'fetch x of asset
            hexY = CInt(Val(game.Data.StringListObj(listID5).GetData(9, assetID, 4))) 'fetch y of asset
            tempLID = CInt(CheckLibVarHex(hexX, hexY, libLoc, "Zones"))
            ' An asset whose recorded zone differs from the zone of its hex switches lid to the
            ' recorded zone. zoneName, hqZoneID and lt_id read earlier still come from the first
            ' zone lookup.
            If zoneNr <> tempLID Then lid = zoneNr
            If Not (hexX = game.SelectX And hexY = game.SelectY) Then
                game.SelectX = hexX
                game.SelectY = hexY
                game.Data.TempVar(2) = game.SelectX
                game.Data.TempVar(3) = game.SelectY
                game.EditObj.interfaceCue = 4
            Else
                game.EditObj.interfaceCue = 3
            End If
        Else
            hexX = game.Data.TempVar(2)
            hexY = game.Data.TempVar(3)
        End If

        ' hexRegime and hexRegimeId stay -1 for an unowned hex.
        If game.Data.MapObj(0).HexObj(hexX, hexY).Regime > -1 Then
            hexRegime = game.Data.MapObj(0).HexObj(hexX, hexY).Regime
            hexRegimeId = game.Data.RegimeObj(hexRegime).id
        End If

        hLocID = -1
        If hqZoneID > 0 Then
            hLocID = game.HandyFunctionsObj.GetLocationByID(hqZoneID)
        End If

        hqNr = -1
        If hLocID > -1 Then hqNr = game.Data.LocObj(hLocID).HQ

        ' View mode 1 shows an asset and 2 shows the hex. A clicked asset forces 1. Otherwise the
        ' pushed value, then the stored HEXVIEW, then 1 is used, and the result is written back so
        ' it persists.
        viewMode = CInt(Val(CheckUDSKey("HEXVIEW", "", 0, 0)))
        If assetID > 0 Then
            viewMode = 1
        Else
            If viewMode < 1 Then
                viewMode = CInt(Val(game.Data.StringListObj(presentStringListID).GetData(0, "HEXVIEW", 1)))
            End If
            If viewMode < 1 Then viewMode = 1
        End If
        ExecKey(presentListID, "HEXVIEW", viewMode.ToString, "", "")
        game.EditObj.UDSpushedPopupText = ""
        ' Any message from the order handling above is laid out, captured as the pushed popup text
        ' through the FINALTEXT key, and cleared again before the panel is built.
        If txt.Length >= 2 Then
            IO_AddClear()
            IO_AddText(txt, 50, 50, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            game.EditObj.UDSpushedPopupText = CheckKey(ioListID, "FINALTEXT", 0, 0)
        End If

        IO_AddClear()
        game.EditObj.UDSinputCounter = -1
        IO_AddHidden("HEXVIEW", viewMode)
        IO_AddHidden("POPUP", 1)
        ' Under fog, a hex never reconned with no last-known record ends the method here, leaving
        ' only the two hidden fields.
        If game.Data.MapObj(0).HexObj(hexX, hexY).MaxRecon < 1 And game.Data.FOWOn = True Then
            If game.Data.MapObj(0).HexObj(hexX, hexY).LastLT(game.Data.Turn) = -1 Then Exit Sub
        End If
        ' A hex outside any player zone but owned by a regime is shown on behalf of that owner.
        ' lt_id is swapped so law, credit and integrity lookups use the owner's id.
        If hexRegime > -1 And systemRegime = -1 Then
            systemRegime = hexRegime
            lt_id = hexRegimeId
        End If
        If systemRegime = -1 Then Exit Sub

        IO_AddHidden("ZONE", lid)
        ' Stores which zone the scroll position belongs to. The ASSETSCROLL check near the top
        ' compares it on the next draw.
        ExecKey(presentListID, "ASSETSCROLLZONE", lid.ToString, "", "")

        IO_AddHidden("TAB", 4)
        Helper_Hardcoded_Zone_Info(1)

        ' Repeated because systemRegime may have been replaced by the hex owner after the first
        ' check.
        If systemRegime = game.Data.Turn Or game.Data.FOWOn = False Then
            reconLevel = 9999
            reconLevelLT = 9999
        End If

        assetCount = 0
        ' Fourteen slots make two rows of seven icons. The scroll pages and the 15 and 29 snaps
        ' below use the same size.
        maxlines = 14
        tempVal = 0
        tempVal2 = -1
        basePicID = game.Data.FindEventPic("", 0, "SE_Present")
        rightPictureID = game.Data.FindEventPic("", 109, "SE_Present")
        lastShown = -1
        scrollDown = False
        scrollUp = False
        firstShown = -1
        picSize = 80
        cityHex = False
        constructionPic = game.Data.FindEventPic("", 5, "SE_Present")

        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location = hLocID And hLocID > -1 Then
            cityHex = True
        End If

        focusX = -1
        scrollTarget = -1
        ' First pass: collect listID5 row indexes into tip with a sort key. The key is
        ' publicPass·100000 + x·200 + y, plus 10000000 for the HQ city's hex. A public asset at
        ' (12,34) scores 102434 and a private one at (50,60) scores 10060, so after the reverse
        ' sort the city comes first, then public, then private assets, each ordered by x and then
        ' y while y stays below 200.
        tip = New SimpleList
        For publicPass = 1 To 0 Step -1 'do two loops to make the way it draws, the way it orders: first public assets, then private ones
            For rowNr = 0 To game.Data.StringListObj(listID5).Length
                curAssetID = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))) 'ID
                assetType = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 1))) 'asset type
                ownerFlag = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 3)))
                posX = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 3))) 'cluster possession x
                posY = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 4))) 'cluster possession y
                tempLID = CInt(CheckLibVarHex(posX, posY, libLoc, "Zones"))
                assetZone = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 0))) 'zone owner id
                ' Without a zone (lid 0), only assets standing on the selected hex are gathered.
                If lid > 0 Or (posX = game.SelectX And posY = game.SelectY) Then
                    ' An asset is listed if either its recorded zone or the zone of its hex is
                    ' lid, so delegated assets appear in both zones. It also needs recon on its
                    ' hex or a zone recon level of at least 5.
                    If (assetZone = lid Or tempLID = lid) And (game.Data.MapObj(0).HexObj(posX, posY).MaxRecon > 0 Or reconLevel >= 5) Then
                        ' Column 5 of the asset type is the public flag: 1 for public, 0 for
                        ' private. The outer loop takes public assets first.
                        If CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 5))) = publicPass Then
                            If hLocID > -1 Then
                                If game.Data.LocObj(hLocID).X = posX And game.Data.LocObj(hLocID).Y = posY Then 'exact position of city, so it will be first in the sort
                                    tip.Add(rowNr, 10000000 + publicPass * 100000 + posX * 200 + posY, 0, 0, 0, 0, 0, True, False)
                                Else
                                    tip.Add(rowNr, publicPass * 100000 + posX * 200 + posY, 0, 0, 0, 0, 0, True, False)
                                End If
                            Else
                                tip.Add(rowNr, publicPass * 100000 + posX * 200 + posY, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next
        Next
        tip.ReverseSort() 'sort the list high to small

        focusAsset = assetID
        If viewMode = 2 Then
            focusAsset = 0
            assetID = 0
        End If

        ' Second pass over the sorted list, before drawing. In view 1 with no asset chosen, the
        ' first asset on the selected hex becomes the focus, and focusX/focusY mark the hex whose
        ' icons are drawn undimmed.
        For publicPass = 1 To 0 Step -1
            For listNr = 0 To tip.Counter
                rowNr = tip.Id(listNr)
                curAssetID = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))) 'asset id
                assetType = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 1))) 'asset type
                ownerFlag = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 3)))
                posX = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 3)))
                posY = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 4)))
                If viewMode = 1 And focusAsset < 1 And game.SelectX = posX And game.SelectY = posY Then
                    focusAsset = curAssetID
                    assetID = curAssetID
                End If
                assetZone = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 0)))
                comeBack = False
                If (assetID = curAssetID Or assetID < 1 And game.SelectX = posX And game.SelectY = posY) And focusX = -1 Then
                    focusX = posX
                    focusY = posY
                    assetID = curAssetID
                    comeBack = True
                End If
                ' tempVal numbers the assets recorded in this zone from 1. scrollTarget becomes
                ' either the requested scroll position or the position of the first asset on
                ' hexX/hexY, so the page containing it can be shown.
                If assetZone = lid And (game.Data.MapObj(0).HexObj(posX, posY).MaxRecon > 0 Or reconLevel >= 5) Then 'only do those if in this zone
                    If CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 5))) = publicPass Then
                        tempVal = tempVal + 1
                        If scrollStart = tempVal And scrollRequested = True Then scrollTarget = tempVal
                        If scrollTarget = -1 And hexX = posX And hexY = posY Then scrollTarget = tempVal
                    End If
                End If
            Next
        Next
        ' Snaps to a page start. A target of 20 gives start 15 and a target of 30 or more gives
        ' 29. A target of 14 or less leaves scrollStart as it was.
        If scrollTarget > -1 Then
            If scrollTarget > 28 Then
                scrollStart = 29
            ElseIf scrollTarget > 14 Then
                scrollStart = 15
            End If
        End If

        position = 0
        tempVal2 = -1
        drawY = 18
        ' Icon clicks run this event with the pushed ASSETID, which brings the method back with
        ' that asset in focus.
        libStringListID = CheckGetEventByLib("SE_Present", 101, 0, 0)
        colors = System.Drawing.Color.FromArgb(100, 255, 255, 0) 'default, temp
        ' The highlight behind the focused icon uses the shown regime's colour at alpha 200. It
        ' stays yellow at alpha 100 only if no regime slot is set.
        If systemRegime > -1 Then colors = System.Drawing.Color.FromArgb(200, game.Data.RegimeObj(systemRegime).Red, game.Data.RegimeObj(systemRegime).Green, game.Data.RegimeObj(systemRegime).Blue)

        ' Drawing pass. position counts every listed asset and assetCount repeats it. Only
        ' positions scrollStart to scrollStart+13 are drawn, and tempVal2 is the slot index 0–13
        ' within that page.
        For publicPass = 1 To 0 Step -1
            For listNr = 0 To tip.Counter
                rowNr = tip.Id(listNr)
                curAssetID = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))) 'ID
                assetType = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 1))) 'asset type
                ownerFlag = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 3)))
                posX = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 3))) 'cluster possession x
                posY = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 4))) 'cluster possession y
                tempLID = CInt(CheckLibVarHex(posX, posY, libLoc, "Zones"))
                owner = game.Data.MapObj(0).HexObj(posX, posY).Regime 'get the actual owner when in cluster view
                assetZone = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 0))) 'zone id
                If (assetZone = lid Or tempLID = lid) And (game.Data.MapObj(0).HexObj(posX, posY).MaxRecon > 0 Or reconLevel >= 5) Then 'only do those if in this zone
                    If CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 5))) = publicPass Then
                        position = position + 1
                        assetCount = assetCount + 1
                        If position >= scrollStart And position <= scrollStart + maxlines - 1 Then
                            ' With no asset chosen yet, the first drawn asset becomes assetID but
                            ' not focusAsset, so it gets no highlight.
                            If assetID < 1 Then assetID = curAssetID
                            If firstShown = -1 Then firstShown = position
                            tempVal2 = tempVal2 + 1
                            ' Column = slot mod 7, spaced picSize+12 = 92 px from x 446. Slots
                            ' 7–13 form a second row 94 px lower, so slot 9 lands at (630, 112).
                            drawX = CInt(Math.Floor(CDec((tempVal2 + 14) Mod 7))) * (picSize + 12)
                            drawX = drawX + 446
                            drawY = 18
                            If tempVal2 > 6 Then drawY = drawY + picSize + 14
                            underConstruction = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 8))) 'under construction flag
                            maxLevel = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 2))) 'Max Level
                            customName = game.Data.StringListObj(listID5).Data(rowNr, 10) 'custom name or hexname
                            ' When the asset's hex holds a location that is not the HQ of the
                            ' hex's zone, the location's name replaces the stored name and is
                            ' written back into column 10 of the asset row.
                            If game.Data.MapObj(0).HexObj(posX, posY).Location > -1 And tempLID > 0 Then
                                If CInt(Val(game.Data.StringListObj(listID3).GetData(0, tempLID, 6))) <> game.Data.LocObj(game.Data.MapObj(0).HexObj(posX, posY).Location).ID Then
                                    customName = game.Data.LocObj(game.Data.MapObj(0).HexObj(posX, posY).Location).Name
                                    game.Data.StringListObj(listID5).Data(rowNr, 10) = customName
                                End If
                            End If
                            txt2 = game.Data.StringListObj(listID8).GetData(0, assetType, 12)
                            assetMode = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 5))) 'mode
                            If publicPass = 1 Then
                                txt = "Public Asset" & vbNewLine
                            Else
                                txt = "Private Asset" & vbNewLine
                            End If
                            recordID = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 0)))
                            ' An asset listed because its hex lies in this zone while it is
                            ' recorded in another zone is marked evacuated unless the player owns
                            ' the hex. The reverse case, an asset in this zone on a player hex of
                            ' a foreign zone, gets the same mark.
                            If recordID <> lid Then
                                If hexRegime <> game.Data.Turn Then
                                    txt = txt & "Is an evacuated asset. Cannot be used." & vbNewLine
                                Else
                                    txt = txt & "Belongs to zone: " & game.Data.StringListObj(listID3).GetData(0, recordID, 7) & "." & vbNewLine
                                End If
                            ElseIf systemRegime <> game.Data.Turn And hexRegime = game.Data.Turn Then
                                txt = txt & "Is an evacuated asset. Cannot be used." & vbNewLine
                            End If
                            turnsLeft = ""
                            If underConstruction > 0 Then
                                ' Remaining turns ×100 minus column 12 progress: column 7 = 3 and
                                ' column 12 = 40 give 260, shown as "2.6". Anything that rounds to
                                ' "0" is shown as "0.1" so it never reads as finished.
                                tempVal3 = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 7))) * 100 - CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 12)))
                                turnsLeft = CSng(Math.Round(tempVal3 / 100, 1)).ToString
                                If turnsLeft = "0" Then turnsLeft = "0.1"
                                txt = txt & "Under construction." & vbNewLine & txt2 & " level " & maxLevel.ToString & vbNewLine
                                txt = txt & turnsLeft & " turns till completion."
                            Else
                                txt = txt & txt2 & " level " & maxLevel.ToString
                                ' Named assets (column 3 of the type above 0) get their
                                ' upper-cased name as the first tooltip line.
                                If ownerFlag > 0 Then txt = customName.ToUpper & vbNewLine & txt
                            End If
                            tempVal = 0
                            ' listID16 rows whose column 0 is this asset and column 1 is 1 or 2
                            ' add their column 2 text. The heading is added once, before the first
                            ' match.
                            For problemRow = 0 To game.Data.StringListObj(listID16).Length
                                If CInt(Val(game.Data.StringListObj(listID16).Data(problemRow, 0))) = curAssetID Then
                                    If CInt(Val(game.Data.StringListObj(listID16).Data(problemRow, 1))) = 2 Or CInt(Val(game.Data.StringListObj(listID16).Data(problemRow, 1))) = 1 Then
                                        If tempVal = 0 Then txt = txt & vbNewLine & vbNewLine & "Problems or Special Modifiers:"
                                        tempVal = tempVal + 1
                                        txt = txt & vbNewLine & game.Data.StringListObj(listID16).Data(problemRow, 2)
                                    End If
                                End If
                            Next
                            ' On hexes the player does not own, the tooltip shrinks to the type
                            ' name alone.
                            If owner <> game.Data.Turn Then txt = txt2
                            assetPic = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 8)))
                            If curAssetID = assetID And focusAsset > 0 Then IO_AddTemporaryPic(drawX - 7, drawY - 7, picSize + 14, picSize + 14, "shadow/random/whiteblock3.png", colors, 0)
                            ' Icons on the focus hex carry their tooltip and click directly. Other
                            ' icons are drawn at alpha 128, with a second call without a picture
                            ' carrying the tooltip and ASSETID click.
                            If focusX = posX And focusY = posY Then
                                IO_AddEventPic(drawX, drawY, picSize, picSize, assetPic, txt, libStringListID, "ASSETID", curAssetID, 0)
                                tempColor = System.Drawing.Color.White
                            Else
                                IO_AddEventPic(drawX, drawY, picSize, picSize, assetPic, "", -1, 255, 255, 255, 128) 'dim the picture when not selected
                                IO_AddEventPic(drawX, drawY, picSize, picSize, -1, txt, libStringListID, "ASSETID", curAssetID, 0)
                                tempColor = System.Drawing.Color.Gray
                            End If
                            ' VB's And binds tighter than Or, so the markers show for the hex
                            ' owner, or when integrity is 1 with both fog and shroud off.
                            If owner = game.Data.Turn Or integrity = 1 And game.Data.FOWOn = False And game.Data.ShrowdOn = False Then 'other text when under construction or motballed
                                If underConstruction > 0 Then
                                    IO_AddText(turnsLeft & "t", drawX + 3, drawY + 63, 80, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                                    IO_AddEventPic(drawX, drawY, picSize, picSize, constructionPic, txt, -1) 'add construction graphic
                                End If
                                If maxLevel > 0 Then
                                    IO_AddText(maxLevel.ToString, drawX + 60, drawY + 49, 80, IO_ColNr.White, IO_FontNr.RegularBigger, False, False, False, False)
                                End If
                                ' Mode marker at the icon's lower left: "-" for motballed (-1),
                                ' "X" for closed (-2) and "Prd" for any other mode.
                                If underConstruction = 0 Then
                                    If assetMode = -1 Then
                                        IO_AddText("-", drawX + 3, drawY + 63, 20, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                                    ElseIf assetMode = -2 Then
                                        IO_AddText("X", drawX + 3, drawY + 63, 20, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                                    Else
                                        IO_AddText("Prd", drawX + 3, drawY + 63, 45, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                                    End If
                                End If
                                ' The asset sits in one zone's hex but is recorded in another
                                ' zone.
                                If tempLID <> assetZone Then 'text for when delegated
                                    IO_AddText("DELEGATED", drawX + 1, drawY + 19, 90, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                                End If
                            End If
                            ' Label band at the top of the icon: yellow text on rightPictureID for
                            ' public assets, white text on basePicID for private ones. "City" wins
                            ' over the custom name on the HQ hex, and names of one character or
                            ' less are not shown.
                            If publicPass = 1 Then
                                If hLocID > -1 Then
                                    If game.Data.LocObj(hLocID).X = posX And game.Data.LocObj(hLocID).Y = posY Then
                                        IO_AddEventPic(drawX + 2, drawY + 2, 76, 13, rightPictureID, "", 0, 75, 75, 0, 255)
                                        IO_AddText("City", drawX, drawY + 2, 80, IO_ColNr.Yellow, IO_FontNr.Small, False, False, False, False)
                                    ElseIf ownerFlag >= 1 And customName.Length > 1 Then
                                        IO_AddEventPic(drawX + 2, drawY + 2, 76, 13, rightPictureID, "", 0, 75, 75, 0, 255)
                                        IO_AddText(customName, drawX, drawY + 2, 80, IO_ColNr.Yellow, IO_FontNr.Small, False, False, False, False)
                                    End If
                                ElseIf ownerFlag >= 1 And customName.Length > 1 Then
                                    IO_AddEventPic(drawX + 2, drawY + 2, 76, 13, rightPictureID, "", 0, 75, 75, 0, 255)
                                    IO_AddText(customName, drawX, drawY + 2, 80, IO_ColNr.Yellow, IO_FontNr.Small, False, False, False, False)
                                End If
                            ElseIf hLocID > -1 Then
                                If game.Data.LocObj(hLocID).X = posX And game.Data.LocObj(hLocID).Y = posY Then
                                    IO_AddEventPic(drawX + 2, drawY + 2, 76, 13, basePicID)
                                    IO_AddText("City", drawX, drawY + 2, 80, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                                ElseIf ownerFlag >= 1 And customName.Length > 1 Then
                                    IO_AddEventPic(drawX + 2, drawY + 2, 76, 13, basePicID)
                                    IO_AddText(customName, drawX, drawY + 2, 80, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                                End If
                            ElseIf ownerFlag >= 1 And customName.Length > 1 Then
                                IO_AddEventPic(drawX + 2, drawY + 2, 76, 13, basePicID)
                                IO_AddText(customName, drawX, drawY + 2, 80, IO_ColNr.White, IO_FontNr.Small, False, False, False, False)
                            End If
                            lifePoints = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 6))) 'damage
                            assetIntegrity = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 11))) 'integrity
                            If allowedToSee2 = True Or owner = game.Data.Turn Then
                                IO_AddEventPic(drawX + 4, drawY + 75, 72, 4, basePicID)
                                ' The integrity bar is 70 px at 100%. For example, 60 gives 42 px
                                ' in blue. The colour bands are green ≥100, yellow 75–99, blue
                                ' 50–74 and red ≤49, at alpha 128.
                                tempVal3 = CInt(70 * assetIntegrity / 100)
                                tempColor = System.Drawing.Color.White
                                If assetIntegrity >= 100 Then tempColor = System.Drawing.Color.Green
                                If assetIntegrity >= 75 And assetIntegrity <= 99 Then tempColor = System.Drawing.Color.Yellow
                                If assetIntegrity >= 50 And assetIntegrity <= 74 Then tempColor = System.Drawing.Color.Blue
                                If assetIntegrity <= 49 Then tempColor = System.Drawing.Color.Red
                                tempColor = System.Drawing.Color.FromArgb(128, tempColor.R, tempColor.G, tempColor.B) 'adapt alpha so color is lighter, makes it look nicer with text ontop
                                If assetIntegrity > 0 Then IO_AddTemporaryPic(drawX + 5, drawY + 76, tempVal3, 2, "shadow/random/whiteblock3.png", tempColor, 0)
                            End If
                            ' The damage bar uses the square root of damage, capped at 20, over 39
                            ' px and grown upward from the bottom. Damage 100 gives 10, then
                            ' CInt(19.5) = 20 px.
                            lifePoints = CInt(Math.Sqrt(lifePoints))
                            If lifePoints > 0 Then
                                IO_AddEventPic(drawX + 64, drawY + 18, 12, 41, basePicID)
                                If lifePoints > 20 Then lifePoints = 20
                                tempVal3 = CInt(39 * lifePoints / 20)
                                tempColor = System.Drawing.Color.Red
                                tempColor = System.Drawing.Color.FromArgb(200, tempColor.R, tempColor.G, tempColor.B)
                                If tempVal3 > 0 Then IO_AddTemporaryPic(drawX + 65, drawY + 19 + (39 - tempVal3), 10, tempVal3, "shadow/random/whiteblock3.png", tempColor, 0)
                            End If
                        ElseIf position > scrollStart + maxlines - 1 Then
                            scrollUp = True
                        ElseIf position < scrollStart Then
                            scrollDown = True
                        End If
                        lastShown = position
                    End If
                End If
            Next
        Next
        libStringListID = CheckGetEventByLib("SE_Present", 101, 0, 0)
        ' The arrows jump 14 positions, clamped to 1 and to the last position. The counter is
        ' page/pages with 14 per page: scrollStart 15 and 30 assets give "2/3".
        If position > 14 Then 'if can't be displayed on main screen
            drawX = 1095
            downArrowPic = game.Data.FindEventPic("", 9, "SE_Present") 'down arrow graphic
            upArrowPic = game.Data.FindEventPic("", 8, "SE_Present") 'up arrow graphic
            If scrollDown = True Then
                tempVal = System.Math.Max(1, firstShown - 14)
                IO_AddEventPic(drawX, 21, 30, 30, upArrowPic, "Up", libStringListID, "ASSETSCROLL", tempVal, 0)
            End If
            If scrollUp = True Then
                tempVal = System.Math.Min(lastShown, firstShown + 14)
                IO_AddEventPic(drawX, 79, 30, 30, downArrowPic, "Down", libStringListID, "ASSETSCROLL", tempVal, 0)
            End If
            tempVal = CInt(Math.Floor((scrollStart - 1) / 14)) + 1
            tempVal2 = CInt(Math.Floor((lastShown - 1) / 14)) + 1
            If tempVal2 < 1 Then tempVal2 = 1
            IO_AddTextCenter(tempVal.ToString & "/" & tempVal2.ToString, drawX - 12, 59, 55, IO_ColNr.White, IO_FontNr.Small)
        End If

        ' Hex facts are shown only when no asset is in focus: an explicit hex view, or an asset
        ' view with no asset on the selected hex.
        If focusAsset < 1 Then 'only if no asset in focus
            drawX = 20
            drawY = 10
            txt = "Hex " & game.SelectX.ToString & "," & game.SelectY.ToString
            IO_AddText(txt, drawX - 2, drawY, 420, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            drawY = drawY + 11

            ' Each hex value is read through a lib var looked up by name in SE_Data. A lib var the
            ' hex lacks reads as whatever GetHexLibVarValue returns for it.
            tempVal = game.Data.FindLibVar("MiningEase", libLoc)
            lightMining = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("MiningType", libLoc)
            heavyMining = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("MiningReserve", libLoc)
            heavyMiningReserve = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("Scavenge", libLoc)
            itemsScavenge = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("freeFolk", libLoc)
            freeFolk = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("perk", libLoc)
            perk = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("miningDiscovery", libLoc)
            lightMiningDiscovery = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("rain", libLoc)
            rain = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("temperature", libLoc)
            temperature = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("hexName", libLoc)
            hexName = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("artifactType", libLoc)
            artifactType = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("artifactQty", libLoc)
            artifactQty = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)
            tempVal = game.Data.FindLibVar("artifactDiscovered", libLoc)
            artifactDiscovered = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(tempVal)

            ' The landscape row in listID18 adds a fixed resource (column 1) with its own mining
            ' level (column 2). It is shown next to the hex's own deposit and always has unlimited
            ' reserves.
            landResource = CInt(Val(game.Data.StringListObj(listID18).GetData(0, game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType, 1)))
            landMiningLevel = CInt(Val(game.Data.StringListObj(listID18).GetData(0, game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType, 2)))

            If reconLevel2 > 0 Then
                If hexName > 0 Then
                    drawY = drawY + 19
                    txt = "Area known as:"
                    IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    txt = game.Data.StringListObj(listID1).GetData(0, hexName, 1)
                    IO_AddText(txt, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If

                drawY = drawY + 19
                txt = "Hex Temperature:"
                IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                txt = temperature.ToString
                IO_AddText(txt, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                drawY = drawY + 19
                txt = "Hex Rain/year:"
                IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                txt = rain.ToString
                IO_AddText(txt, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                If freeFolk > 0 Then
                    drawY = drawY + 19
                    txt = "Free Folk:"
                    IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' Stored in hundreds. Only one thousands dot is inserted: 12 gives "1.200",
                    ' while 12345 gives "1234.500".
                    freeFolk = freeFolk * 100
                    txt2 = freeFolk.ToString
                    If freeFolk >= 1000 Then txt2 = Left(txt2, txt2.Length - 3) & "." & Right(txt2, 3) 'with dots
                    IO_AddText(txt2, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If

                If perk > 0 Then
                    drawY = drawY + 19
                    txt = game.Data.StringListObj(listID2).GetData(0, perk, 1)
                    txt2 = game.Data.StringListObj(listID2).GetData(0, perk, 7)
                    ' The name is followed by a <<…>> block built from 5000 plus the perk number,
                    ' the name and the text from column 7.
                    txt = txt & " <<[?" & (5000 + perk).ToString & "];" & txt & ";" & txt2 & ">>"
                    IO_AddText("Special: " & txt, drawX, drawY, 340, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If

                drawY = drawY + 19
                txt = "Scavengeable ruins:"
                IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                txt = "None"
                If itemsScavenge > 0 Then
                    txt = itemsScavenge.ToString & " scav points"
                End If
                IO_AddText(txt, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                ' Artifacts appear only once discovered. The quantity is shown as a ratio, for
                ' example "(1:4)".
                If artifactDiscovered > 0 And artifactType > 0 Then
                    drawY = drawY + 19
                    txt = "Archeological Find:"
                    IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    If artifactType = 1 Then txt = "Very Rare Art."
                    If artifactType = 2 Then txt = "Rare Artifacts"
                    If artifactType = 3 Then txt = "Uncommon Art."
                    If artifactType = 4 Then txt = "Common Artifacts"
                    txt = txt & "(1:" & artifactQty.ToString & ")"
                    IO_AddText(txt, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If

                drawY = drawY + 19
                txt = "Resources:"
                IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                txt = "None"
                If tempVal > 0 And lightMiningDiscovery < 1 Then
                    If heavyMining = 1 Then txt = "Fuel"
                    If heavyMining = 2 Then txt = "Metals"
                    If heavyMining = 3 Then txt = "Rare metals"
                    If heavyMining = 4 Then txt = "Radioactives"
                    If heavyMining = 5 Then txt = "Water"
                End If

                ' A landscape resource equal to the hex deposit type is not listed twice.
                ' Otherwise it is appended, replacing "None" or after a comma.
                If landResource > 0 And landResource <> heavyMining Then
                    If txt = "None" Then txt = "" Else txt = txt & ", "
                    If landResource = 1 Then txt = txt & "Fuel"
                    If landResource = 2 Then txt = txt & "Metals"
                    If landResource = 3 Then txt = txt & "Rare metals"
                    If landResource = 4 Then txt = txt & "Radioactives"
                    If landResource = 5 Then txt = txt & "Water"
                End If

                IO_AddText(txt, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                ' VB precedence reads this as (deposit known and not a discovery) Or landscape
                ' resource, so either source alone opens the two mining lines.
                If heavyMining > 0 And lightMiningDiscovery < 1 Or landResource > 0 Then
                    drawY = drawY + 19
                    txt = "Mining ease:"
                    IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    txt = ""
                    If heavyMining > 0 And lightMiningDiscovery < 1 Then txt = "level " & lightMining.ToString
                    If heavyMining > 0 And lightMiningDiscovery < 1 And landResource > 0 Then txt = txt & ", "
                    If landResource > 0 Then txt = txt & "level " & landMiningLevel.ToString
                    IO_AddText(txt, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    drawY = drawY + 19
                    txt = "Mining reserves:"
                    IO_AddText(txt, drawX, drawY, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    txt = ""
                    txt2 = heavyMiningReserve.ToString
                    If heavyMiningReserve >= 1000 Then txt2 = Left(txt2, txt2.Length - 3) & "." & Right(txt2, 3) 'with dots
                    If heavyMining > 0 And lightMiningDiscovery < 1 Then txt = txt2
                    If heavyMining > 0 And lightMiningDiscovery < 1 And landResource > 0 Then txt = txt & ", "
                    If landResource > 0 Then txt = txt & "unlimited"
                    IO_AddText(txt, drawX + 200, drawY, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If

            Else
                drawY = drawY + 19
                txt = "No recon on this Hex."
                IO_AddText(txt, drawX, drawY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If

        End If
        ' The detail view needs the focus asset to still match assetID after the passes above,
        ' which can set assetID themselves.
        If focusAsset > 0 And focusAsset = assetID Then
            rowNr = game.Data.StringListObj(listID5).FindRow(9, assetID)

            curAssetID = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))) 'asset id
            assetType = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 1))) 'asset type
            ownerFlag = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 3)))
            posX = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 3)))
            posY = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 4)))
            tempLID = CInt(CheckLibVarHex(posX, posY, libLoc, "Zones"))
            owner = game.Data.MapObj(0).HexObj(posX, posY).Regime 'get the actual owner when in cluster view
            assetZone = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 0))) 'zone owner id
            delegated = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 14)))
            damage = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 6)))
            upkeep = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 13)))
            assetZone = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 0))) 'zone owner id
            underConstruction = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 8))) 'under construction flag
            maxLevel = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 2))) 'Max Level
            customName = game.Data.StringListObj(listID5).Data(rowNr, 10) 'custom name or hexname
            txt2 = game.Data.StringListObj(listID8).GetData(0, assetType, 12)
            publicType = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 5)))
            assetMode = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 5))) 'mode
            production = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 11)))

            drawX = 20
            drawY = 10
            If maxLevel > 0 Then
                ' The type name is followed by the level as a Roman numeral, or stands alone for
                ' level 0.
                txt = txt2 & " " & Trim(game.HandyFunctionsObj.GetRomanNumerical(maxLevel))
            Else
                txt = txt2
            End If
            cityX = -1
            If hLocID > -1 Then
                cityX = game.Data.LocObj(hLocID).X
                cityY = game.Data.LocObj(hLocID).Y
            End If

            IO_AddText(txt, drawX + 38, drawY - 6, 420, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            libStringListID = CheckGetEventByLib("SE_Present", 561, 0, 0)
            ' The "?" button pushes ASSETTYPEID to event 561 for the type's information.
            IO_AddButton(" ?", drawX, drawY + 5, 39, "ASSETTYPEID", assetType, 0, "Get more information on this asset type", libStringListID, 3)

            IO_AddText("ZONE:", drawX + 1, drawY + 27, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            txt = game.Data.StringListObj(listID3).GetData(0, assetZone, 7)
            If delegated > 0 Then txt = txt & " *Delegated*"
            IO_AddText(txt, drawX + 41, drawY + 20, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            drawY = drawY + 40

            fontHere = IO_FontNr.Small
            lineHeight = 14

            If publicType = 1 Then
                txt = "Public"
            Else
                txt = "Private"
            End If
            IO_AddText("OWNER", drawX + 1, drawY + 5, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            If txt = "Public" Then
                IO_AddText(txt, drawX, drawY + 11, 200, IO_ColNr.YellowDark, IO_FontNr.Regular, False, False, False, False)
            Else
                IO_AddText(txt, drawX, drawY + 11, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If

            ' Upkeep comes from column 13 and production from column 11 of the asset row, both
            ' shown as percentages.
            txt = upkeep.ToString & "%"
            If nation = True Then txt = "n/a"
            IO_AddText("UPKEEP", drawX + 85 + 1, drawY + 5, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(txt, drawX + 85, drawY + 11, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            txt = production.ToString & "%"
            If nation = True Then txt = "n/a"
            IO_AddText("PROD", drawX + 150 + 1, drawY + 5, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(txt, drawX + 150, drawY + 11, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            txt = damage.ToString
            If damage <= 0 Then txt = "none"
            IO_AddText("DAM", drawX + 215 + 1, drawY + 5, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(txt, drawX + 215, drawY + 11, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            If underConstruction > 0 Then 'under construction
                tempVal3 = CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 7))) * 100 - CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 12)))
                constructionTurns = CSng(Math.Round(tempVal3 / 100, 1)).ToString
                If constructionTurns = "0" Then constructionTurns = "0.1"
                txt = "Constructing "
            ElseIf assetMode = -1 Then 'present mode of the asset
                txt = "Motballed"
            ElseIf assetMode = -2 Then
                txt = "Abandoned"
            Else
                txt = "Active"
            End If
            IO_AddText("MODE", drawX + 280 + 1, drawY + 5, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddText(txt, drawX + 280, drawY + 11, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            libStringListID = CheckGetEventByLib("SE_Present", 101, 0, 0)
            delegateLibID = CheckGetEventByLib("SE_Present", 569, 0, 0)
            ' Column 25 of the type is tested only for being above 0. The shown price is worked
            ' out from listID7 and laws 302 and 304 exactly as in the NATIONALIZE handler, so the
            ' label matches what will be charged.
            natCost = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 25))) 'get nationalization cost
            If owner = game.Data.Turn Then allowedToSee2 = True
            ' Orders are offered only for the player's own zone and visible assets. The NAT.
            ' button gets state 1 when the price exceeds the credits.
            If allowedToSee2 = True And systemRegime = game.Data.Turn Then
                If natCost > 0 Then
                    credits = CInt(Val(game.Data.StringListObj(listID15).GetData2(0, lt_id, 1, "credits", 2)))
                    tempVal = CInt(Val(game.Data.StringListObj(listID7).GetData3(0, assetType, 1, 3, 2, "credits", 3))) 'get credits needed
                    If game.EventRelatedObj.Helper_HasLaw(302, lt_id) = True Then tempVal = tempVal * 2
                    If game.EventRelatedObj.Helper_HasLaw(304, lt_id) = True Then tempVal = tempVal * 2
                    If tempVal > credits Then
                        txt2 = "You do not have the " & tempVal.ToString & " credits required to nationalize this asset. "
                        buttonState = 1
                    Else
                        txt2 = "Nationalizing this asset will cost you " & tempVal.ToString & " credits. "
                        buttonState = 0
                    End If
                    IO_AddButton("NAT.", drawX, drawY + 32, 75, "NATIONALIZE", curAssetID, buttonState, txt2, libStringListID, 3)
                End If
                ' DEL. sends the asset to event 569 with its ID to change the zone it is delegated
                ' to. Only named asset types (column 3 above 0) get it.
                If ownerFlag > 0 Then
                    IO_AddButton("DEL.", drawX + 75, drawY + 32, 75, "ASSETID", curAssetID, 0, "Change the zone this asset is delegated to", delegateLibID, 3)
                End If
                If publicType = 1 Then
                    ' Only a construction flag of exactly 1 offers cancelling. Its button pushes
                    ' CANCEL with the asset ID, which the handler near the top consumes on the
                    ' next draw.
                    If underConstruction = 1 Then
                        buttonState = 0
                        IO_AddButton("CANCEL CONSTRUCTION", drawX + 150, drawY + 32, 240, "CANCEL", CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))), buttonState, "Click to cancel the construction and recuperate some items used so far.", libStringListID, 3)
                    Else
                        ' The button for the current mode gets state 1: PROD when the mode is 0 or
                        ' above, MOTBALL at -1 and CLOSE at -2.
                        buttonState = 1
                        If assetMode < 0 Then buttonState = 0
                        IO_AddButton("PROD", drawX + 150, drawY + 32, 80, "OPER", CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))), buttonState, "Click to set asset to operational status. Full production.", libStringListID, 3)
                        buttonState = 1
                        If assetMode <> -1 Then buttonState = 0
                        IO_AddButton("MOTBALL", drawX + 235, drawY + 32, 80, "MOTBALL", CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))), buttonState, "Click to assign minimal workers to this asset. No production, but the asset will stay in peak condition, ready to be put on operational status any moment.", libStringListID, 3)
                        buttonState = 1
                        If assetMode <> -2 Then buttonState = 0
                        IO_AddButton("CLOSE", drawX + 320, drawY + 32, 80, "CLOSE", CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))), buttonState, "Close down this assset. No production, zero maintenance. It will eventually break down completely in this mode.", libStringListID, 3)
                    End If
                Else
                    ' Private assets show the same three buttons, all in state 1, with a tooltip
                    ' explaining that they take no orders.
                    txt2 = "Private assets are not controlled by you. Hence you cannot give them orders."
                    buttonState = 1
                    IO_AddButton("PROD", drawX + 150, drawY + 32, 80, "OPER", CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))), buttonState, txt2, libStringListID, 3)
                    IO_AddButton("MOTBALL", drawX + 235, drawY + 32, 80, "MOTBALL", CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))), buttonState, txt2, libStringListID, 3)
                    IO_AddButton("CLOSE", drawX + 320, drawY + 32, 80, "CLOSE", CInt(Val(game.Data.StringListObj(listID5).Data(rowNr, 9))), buttonState, txt2, libStringListID, 3)
                End If
            ElseIf hexRegime = game.Data.Turn Then
                If publicType = 1 And ownerFlag > 0 Then
                    IO_AddButton("ZONE SUBJECT", drawX, drawY + 32, 140, "ASSETID", curAssetID, 0, "Change the zone this asset is subject to", delegateLibID, 3)
                End If
            End If
            drawY = drawY + lineHeight + 50
            If allowedToSee2 = True Then 'present what it delivers and requires for upkeep
                ' ExecMakeAssetPresentation runs for this row first. The loops below then read the
                ' listID17 rows whose column 0 is this asset's ID.
                ExecMakeAssetPresentation(libLoc, rowNr, 0, lid, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)
                startX = drawX
                startY = drawY
                cost = 0
                hasMining = False
                For listNr = 0 To game.Data.StringListObj(listID17).Length
                    recordID = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 0)))
                    If recordID = curAssetID Then
                        infoType = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 1)))
                        kind = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 2)))
                        amount = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 3)))
                        customName = game.Data.StringListObj(listID17).Data(listNr, 3)
                        effectValue = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 4)))
                        If kind = 5 Then hasMining = True 'mining
                    End If
                Next

                ' Each list is keyed by the display text. liste11 holds the names to show, while
                ' the others hold per-name values that are combined further down.
                liste11 = New SimpleStringList
                liste1 = New SimpleStringList
                liste8 = New SimpleStringList
                liste4 = New SimpleStringList
                liste2 = New SimpleStringList
                liste6 = New SimpleStringList
                liste10 = New SimpleStringList
                liste3 = New SimpleStringList

                For listNr = 0 To game.Data.StringListObj(listID17).Length
                    recordID = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 0)))
                    If recordID = curAssetID Then
                        infoType = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 1)))
                        kind = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 2)))
                        amount = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 3)))
                        customName = game.Data.StringListObj(listID17).Data(listNr, 3)
                        effectValue = CInt(Val(game.Data.StringListObj(listID17).Data(listNr, 4)))
                        txt = ""
                        ' Row label: types 1 and 3 use column 3 as text, type 2 looks up the name
                        ' of item column 3 in listID6, and type 4 shows "Construction". The first
                        ' letter is upper-cased.
                        If infoType = 1 Then txt = customName
                        If infoType = 2 Then txt = game.Data.StringListObj(listID6).GetData(0, amount, 1)
                        If infoType = 3 Then txt = customName
                        If infoType = 4 Then txt = "Construction"
                        If txt.Length > 0 Then txt = Left(txt, 1).ToUpper & Mid(txt, 2)
                        ' Grouped by kind: 1 goes to liste8, positive 3 or 5 to liste1 (both also
                        ' to liste11), 21 to liste3, 23 or 25 to liste10, 2 to liste2, 4 or 6 to
                        ' liste4, and 14 or 16 to liste6 for the defence column.
                        If kind = 1 Then 'motballed
                            liste8.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False)
                            liste11.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False)
                        End If
                        If (kind = 3 Or kind = 5) And effectValue > 0 Then 'public=5, private=3
                            liste1.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False)
                            liste11.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False)
                        End If
                        If kind = 21 Then
                            ' For percentage kinds, the smallest value per name is kept, capped at
                            ' 100: entries of 80 and 60 keep 60, and 150 counts as 100.
                            tempVal = liste3.FindNr(txt, -1, -1, -1, -1, -1)
                            If effectValue > 100 Then effectValue = 100
                            If tempVal < 0 Then
                                liste3.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False)
                            ElseIf effectValue < liste3.Weight(tempVal) Then
                                liste3.Weight(tempVal) = effectValue
                            End If
                        End If
                        If kind = 23 Or kind = 25 Then
                            tempVal = liste10.FindNr(txt, -1, -1, -1, -1, -1)
                            If effectValue > 100 Then effectValue = 100
                            If tempVal < 0 Then
                                liste10.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False)
                            ElseIf effectValue < liste10.Weight(tempVal) Then
                                liste10.Weight(tempVal) = effectValue
                            End If
                        End If
                        If kind = 2 Then liste2.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False)
                        If kind = 4 Or kind = 6 Then liste4.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False) 'public=6, private=4
                        If kind = 14 Or kind = 16 Then liste6.AddWeight(txt, effectValue, 0, 0, 0, 0, 0, True, False) 'public=16, private=14
                    End If
                Next

                liste1.ReverseSort()
                liste4.ReverseSort()
                liste6.ReverseSort()
                tempVal = drawY
                lineHeight = 18
                ' At most five rows. For each name, kind = need (liste1 + liste8), amount =
                ' received (liste4 + liste2) and effectValue = need scaled by the liste10 and
                ' liste3 percentages. A need of 10 at 50% gives 5. With 4 received the gap is 1,
                ' so 4 is used and the row reads "4/10". A potential of 8 reads "4(8)/10".
                For listNr = 0 To liste11.Counter
                    If listNr <= 4 Then
                        sValue = liste11.Id(listNr)
                        kind = liste1.FindWeightById(sValue) + liste8.FindWeightById(sValue)
                        amount = liste4.FindWeightById(liste11.Id(listNr)) + liste2.FindWeightById(sValue)
                        effectValue = CInt(Math.Floor(liste1.FindWeightById(sValue) * (liste10.FindWeightById(sValue) / 100)))
                        effectValue = effectValue + CInt(Math.Floor(liste8.FindWeightById(sValue) * (liste3.FindWeightById(sValue) / 100)))
                        If amount < 0 Then amount = 0
                        If effectValue < 0 Then effectValue = 0
                        If effectValue > kind Then effectValue = kind
                        If amount > 0 And effectValue > 0 And Math.Abs(amount - effectValue) <= 1 Then effectValue = amount
                        txt2 = amount.ToString & "/" & kind.ToString
                        If effectValue > amount Then txt2 = amount.ToString & "(" & effectValue.ToString & ")/" & kind.ToString
                        If sValue.Length > 15 Then sValue = Left(sValue, 15)
                        IO_AddText(sValue, drawX, drawY, 190, IO_ColNr.Black, fontHere, False, False, False, False)
                        IO_AddText(txt2, drawX + 130, drawY, 100, IO_ColNr.Black, fontHere, False, False, False, False)
                        barColor = System.Drawing.Color.FromArgb(255, 90, 90, 90)
                        IO_AddTemporaryPic(drawX + 2, drawY + 12, 190, 4, "shadow/random/whiteblock3.png", barColor, 0)
                        ' The need is raised to 1 before dividing, so a zero need cannot divide by
                        ' zero.
                        If kind < 1 Then kind = 1
                        ' The bars are 188 px at full need. A grey bar shows the potential when
                        ' its share exceeds the received share capped at production. The coloured
                        ' bar shows the received amount: 4 of 10 gives 40%, red, CInt(75.2) = 75
                        ' px.
                        cnt2 = CInt(100 * effectValue / kind)
                        tempVal3 = CInt(100 * amount / kind)
                        If tempVal3 > production Then tempVal3 = production
                        If cnt2 > tempVal3 Then
                            popTotal = CInt(188 * effectValue / kind)
                            If popTotal > 0 Then IO_AddTemporaryPic(drawX + 3, drawY + 13, popTotal, 2, "shadow/random/whiteblock3.png", System.Drawing.Color.FromArgb(255, 180, 180, 180), 0)
                        End If
                        popTotal = CInt(188 * amount / kind)
                        barColor = System.Drawing.Color.White
                        If tempVal3 >= 100 Then barColor = System.Drawing.Color.Green
                        If tempVal3 >= 75 And tempVal3 <= 99 Then barColor = System.Drawing.Color.Yellow
                        If tempVal3 >= 50 And tempVal3 <= 74 Then barColor = System.Drawing.Color.Blue
                        If tempVal3 <= 49 Then barColor = System.Drawing.Color.Red
                        barColor = System.Drawing.Color.FromArgb(188, barColor.R, barColor.G, barColor.B) 'adapt alpha so color is lighter, makes it look nicer with text ontop
                        If tempVal3 > 0 Then IO_AddTemporaryPic(drawX + 3, drawY + 13, popTotal, 2, "shadow/random/whiteblock3.png", barColor, 0)
                        drawY = drawY + lineHeight
                    End If
                Next

                ' The defence bonuses start at the same height as the resource rows, in a second
                ' column at x+215.
                drawY = tempVal
                For listNr = 0 To liste6.Counter 'do the defensive bonuses as well
                    If listNr <= 4 Then
                        sValue = liste6.Id(listNr)
                        If sValue.Length > 17 Then sValue = Left(sValue, 17)
                        kind = liste6.Weight(listNr)
                        txt2 = kind.ToString
                        IO_AddText(sValue, drawX + 215, drawY, 200, IO_ColNr.Black, fontHere, False, False, False, False)
                        IO_AddText(txt2, drawX + 355, drawY, 100, IO_ColNr.Black, fontHere, False, False, False, False)
                        drawY = drawY + lineHeight
                    End If
                Next

                ' Types with column 4 equal to 5 add a logistic extension: the location type's
                ' Logistical value scaled by integrity. 20 at 75% gives 15, and 0 shows nothing.
                infoType = CInt(Val(game.Data.StringListObj(listID8).GetData(0, assetType, 4)))
                If infoType = 5 Then
                    amount = CInt(Val(game.Data.StringListObj(listID5).GetData(9, curAssetID, 3)))
                    effectValue = CInt(Val(game.Data.StringListObj(listID5).GetData(9, curAssetID, 4)))
                    integrityValue = CInt(Val(game.Data.StringListObj(listID5).GetData(9, curAssetID, 11))) 'get integrity
                    logLoc = game.Data.MapObj(0).HexObj(amount, effectValue).Location
                    kind = CInt(game.Data.LocTypeObj(game.Data.LocObj(logLoc).Type).Logistical * integrityValue / 100)
                    If kind > 0 Then
                        sValue = "Log. Extension"
                        txt2 = kind.ToString
                        IO_AddText(sValue, drawX + 215, drawY, 200, IO_ColNr.Black, fontHere, False, False, False, False)
                        IO_AddText(txt2, drawX + 355, drawY, 100, IO_ColNr.Black, fontHere, False, False, False, False)
                        drawY = drawY + lineHeight
                    End If
                End If
            End If
        End If

        ' Right-hand button column, each button placed 35 px below the previous one.
        drawX = 1132
        drawY = 6

        ' A player who owns the hex but not its zone can still order new assets there. The zone
        ' owner can do so only when the zone has an HQ location.
        If hexRegime = game.Data.Turn And systemRegime <> game.Data.Turn Then
            libStringListID = CheckGetEventByLib("SE_Present", 106, 0, 0)
            IO_AddButton("NEW ASSET", drawX, drawY, 144, "POPUP", 1, 0, "Order construction of a new asset in this hex", libStringListID, 2)
            drawY = drawY + 35
        End If

        If systemRegime = game.Data.Turn Then
            If hLocID > -1 Then
                libStringListID = CheckGetEventByLib("SE_Present", 106, 0, 0)
                IO_AddButton("NEW ASSET", drawX, drawY, 144, "POPUP", 1, 0, "Order construction of a new asset in this hex", libStringListID, 2)
                drawY = drawY + 35
            End If

            'allow establishment of new zones
            If hLocID < 0 Then
                ' Outside any HQ zone, the player may found a zone on an out-of-city asset. Each
                ' failed check overwrites txt, so the last failing check gives the tooltip: with
                ' too few PP and no asset, it reads "No asset present".
                txt = ""
                ' GetData3 finds the row with column 8 = 0 (not under construction) standing on
                ' the TempVar hex and returns its column 9 asset ID. An empty result gives 0.
                curAssetID = CInt(Val(game.Data.StringListObj(listID5).GetData3(8, 0, 3, game.Data.TempVar(2), 4, game.Data.TempVar(3), 9)))
                zoneNr = 0
                If curAssetID > 0 Then zoneNr = CInt(Val(game.Data.StringListObj(listID5).GetData(9, curAssetID, 0)))
                zoneHqID = CInt(Val(game.Data.StringListObj(listID3).GetData(0, zoneNr, 6)))
                zoneLoc = game.HandyFunctionsObj.GetLocationByID(zoneHqID)
                errorState = 0
                If game.Data.RegimeObj(game.Data.Turn).ResPts < 5 Then
                    txt = "You need at least 5 PP to make a new Zone"
                    errorState = 1
                End If
                If Helper_GetClosestOtherCity(game.Data.TempVar(2), game.Data.TempVar(3)) < 5 Then
                    txt = "You can only create a new Zone at distance 5 or more from an existing City"
                    errorState = 1
                End If
                If curAssetID < 1 Then
                    txt = "No asset present in selected hex"
                    errorState = 1
                End If
                If zoneLoc > -1 Then
                    If game.Data.LocObj(zoneLoc).X = game.Data.TempVar(2) And game.Data.LocObj(zoneLoc).Y = game.Data.TempVar(3) Then
                        txt = "You need to select an out-of-city Asset to make a new Zone"
                        errorState = 1
                    End If
                End If
                If txt = "" Then txt = "Order founding of a new Zone [5PP]"
                libStringListID = CheckGetEventByLib("SE_Present", 508, 0, 0)
                IO_AddButton("NEW ZONE [5PP]", drawX, drawY, 144, "POPUP", 1, errorState, txt, libStringListID, 2)
                drawY = drawY + 35
            End If

            If systemRegime = game.Data.Turn And Helper_IsDebug() = True Then
                libStringListID = CheckGetEventByLib("SE_Present", 108, 0, 0)
                IO_AddButton("More (Debug)", drawX, drawY, 144, "CHOICE", lid, 0, "Go to the details popup of this zone", libStringListID, 2)
                drawY = drawY + 35
            End If
        End If

        libStringListID = CheckGetEventByLib("SE_Present", 101, 0, 0)
        ' A transparent hot spot at (357,10) switches views. In asset view it offers the hex view
        ' (2) and ends the method; otherwise it offers the asset view (1).
        If viewMode = 1 Then
            IO_AddEventPic(357, 10, 70, 50, -1, "Click to view info on the Hex", libStringListID, "HEXVIEW", 2, 0)
            drawY = drawY + 35
            Exit Sub
        End If
        IO_AddEventPic(357, 10, 70, 50, -1, "Click to view selected Asset", libStringListID, "HEXVIEW", 1, 0)
        drawY = drawY + 35
    End Sub

End Class
