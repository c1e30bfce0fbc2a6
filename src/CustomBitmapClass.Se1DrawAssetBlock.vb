' Draws one Sword Empires asset card, 156 by 208 pixels, onto a Graphics surface, and registers
' the card's tooltips and click regions on the given window. Se1_DrawAssetBlock first reads the
' row argument as a regular asset row, a hex perk or a free folk settlement, and gathers the
' matching string list data. It then paints in layers: tinted background, event picture, border,
' leader feat badge, status bars, top and bottom labels, and the input and output grids. The
' string list slot numbers are class-level fields loaded on the first call and kept across calls,
' and slotDetail is switched on each call between the preview and the normal detail list. Drawing
' also writes game state: it can overwrite an asset's location name, delete a feat row whose
' leader is dead, and change game.seColBrown, which later steps read.
Partial Public Class CustomBitmapClass
    'Creates graphics for the screen etc

#Region "Sword Empires 1"

    ''' <summary>
    ''' tx and ty are the card's top-left corner. curAssetId decides whether the whole-card tooltip
    ''' offers more information or selection. zoneNr and zoneRegNr are the zone and the regime index
    ''' the card is viewed from. specialOnX, specialOnY and specialType are read only when
    ''' assetRowOrSpecialCode is a perk or free folk code.
    ''' </summary>
    Public Sub Se1_DrawAssetBlock(ByRef g As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByRef tWindow As WindowClass, ByVal curAssetId As Integer, ByVal assetRowOrSpecialCode As Integer, ByVal specialOnX As Integer, ByVal specialOnY As Integer, ByVal specialType As Integer, ByVal zoneNr As Integer, ByVal zoneRegNr As Integer, Optional ByVal usePreviewMode As Boolean = False)
        'SE1 Draw a block with a specific asset

        'General use variables
        Dim tId As Integer
        Dim tType As Integer
        Dim tc As Integer
        Dim tc2 As Integer
        Dim tc3 As Integer
        Dim tc4 As Integer
        Dim perkTypeValue As Integer

        'Zone the hex belongs to
        Dim hexZone As Integer
        Dim assetControl As Integer
        Dim assetPublic As Integer

        'Unique id of asset
        Dim assetId As Integer
        Dim eventPicNr As Integer

        'Actual Asset Type
        Dim assetType As Integer

        'Zone the asset belongs to
        Dim assetZone As Integer
        Dim wx As Integer
        Dim wy As Integer

        'Col
        Dim tCol As Color

        Dim productionItem As Integer

        Dim simpleUp As SimpleStringList
        Dim simpleDown As SimpleStringList
        Dim simpleProdSurplus As SimpleStringList
        Dim simpleConsumeNeeded As SimpleStringList
        Dim simpleConsume As SimpleStringList
        Dim simpleProduced As SimpleStringList
        Dim simpleUp2 As SimpleStringList
        Dim simpleDown2 As SimpleStringList

        Dim hasLegacy As Boolean
        Dim damage As Integer

        ' Every string list and library variable lookup in this method goes through this library
        ' name.
        Dim stringSlot As String = "SE_Data"

        ' The slot fields are class-level, so this block runs until slotAssets holds a valid
        ' index. After that, later calls reuse the cached indices instead of searching the library
        ' again.
        If slotAssets < 1 Then

            slotPaid = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 500, 0, 0))
            slotKeyReplace = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 515, 0, 0))
            slotHexNames = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 382, 0, 0))
            slotPerks = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 381, 0, 0))

            slotZones = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 123, 0, 0))

            ' slotAssets is the field the guard above tests, so it must be set in this block for
            ' the caching to take effect.
            slotAssets = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 148, 0, 0))
            slotAssetLog = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 241, 0, 0))

            slotAssetTypes = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 144, 0, 0))
            slotItemType = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 149, 0, 0))
            slotAssetPresentation = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 166, 0, 0))
            slotZones = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 123, 0, 0))
            slotDetailPreview = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 513, 0, 0))
            slotDetail = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 361, 0, 0))
            ' slotOrigDetail keeps the normal detail list index. This lets the preview switch
            ' below put slotDetail back after a preview call has changed it.
            slotOrigDetail = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 361, 0, 0))
            slotConstruction = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringSlot, 150, 0, 0))

        End If

        ' Feat lists have their own guard, so they are loaded even if the asset slots were already
        ' cached.
        If slotCharFeat < 1 Then
            slotCharFeat = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
            SlotCharFeatType = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
        End If

        'Border Color
        Dim borderColor As Color

        Dim freeFolk As Integer
        Dim assetTypeName As String
        Dim hexControl As Integer
        Dim assetRow As Integer
        Dim assetNeed As Integer
        Dim infoText As String
        Dim assetPerc As Integer
        Dim assetClass As Integer
        Dim efficiency As Integer
        Dim zoneLocId As Integer
        Dim zoneLocNr As Integer
        Dim zoneLocX As Integer
        Dim zoneLocY As Integer
        Dim assetGroup As Integer
        Dim assetMode As Integer
        Dim wRegNr As Integer
        Dim wRegId As Integer
        Dim hexPerkId As Integer
        Dim text As String
        Dim id As String
        Dim tStr As String
        Dim locName As String
        Dim shortName As String
        Dim valueStr As String
        Dim portraitOffset As Integer
        Dim leaderId As Integer
        Dim featDesc As String
        Dim featName As String
        Dim featTypeId As Integer
        Dim tInt As Integer
        Dim tInt2 As Integer
        Dim tValue As Integer
        Dim turnsStr As String
        Dim tCount As Integer
        Dim constructionNeeded As Integer
        Dim tFactor As Integer
        Dim eventNr As Integer
        Dim replaceRow As Integer
        Dim bCol2 As Color
        Dim bottomName As String
        Dim hexNameLibVar As Integer
        Dim topName As String
        Dim perkLibVar As Integer
        Dim tx2 As Integer
        Dim ty2 As Integer
        Dim maintained As Integer
        Dim publicType As Integer
        Dim logReason As String
        Dim leaderAlive As Integer
        Dim slotCharacters As Integer
        Dim leaderName As String
        Dim factionId As Integer
        Dim factionName As String
        Dim slotChars As Integer
        Dim slotFaction As Integer
        Dim featKind As Integer
        Dim featCol As Color
        Dim featTextCol As Color
        Dim featDescText As String
        Dim featSymbol As String
        Dim featNameText As String
        Dim hubLoc As Integer

        Dim tCou As Integer
        Dim tCou2 As Integer
        Dim tCou3 As Integer
        Dim tCou4 As Integer
        Dim tCou5 As Integer
        Dim tCou6 As Integer

        'Get ref to if politics is enabled
        Dim politicsEnabled As Boolean = game.EventRelatedObj.Helper_PolticsEnabled

        ' slotDetail is a shared field. Without the explicit reset in the non-preview branch, one
        ' preview call would leave every later normal call reading the preview detail list. With
        ' no preview list (index -1), preview mode falls back to the normal details.
        If usePreviewMode = True Then
            If slotDetailPreview > -1 Then
                slotDetail = slotDetailPreview
            Else
                slotDetail = slotOrigDetail
            End If
        Else
            slotDetail = slotOrigDetail
        End If
        ' If the preview slot index is past the last string list, the normal detail list is used
        ' even in preview mode.
        If slotDetailPreview > game.Data.StringListObj.GetUpperBound(0) Then
            slotDetail = slotOrigDetail
        End If

        ' assetRowOrSpecialCode is either a real row in the asset list or an encoded perk or free
        ' folk marker, and is decoded by the range checks below.
        assetRow = assetRowOrSpecialCode

        wRegNr = zoneRegNr

        ' zoneRegNr is an index into RegimeObj. Later checks compare wRegNr, not the id, against
        ' game.Data.Turn to decide whether the viewer owns the zone.
        wRegId = game.Data.RegimeObj(wRegNr).id

        hexControl = -1
        zoneLocNr = -1

        perkLibVar = game.Data.FindLibVar("perk", stringSlot)
        hexNameLibVar = game.Data.FindLibVar("hexname", stringSlot)

        hexPerkId = -1
        assetType = -1
        freeFolk = 0

        ' Codes from 9,000,000 to 14,999,999 mark a hex perk. The synthetic asset id packs the
        ' hex: x 12, y 34 gives 9,012,034. These ids stay distinct while y is below 1000.
        ' assetType stays -1, so all regular-asset branches are skipped.
        If assetRow >= 9000000 And assetRow < 15000000 Then
            'PERK
            hexPerkId = specialType
            wx = specialOnX
            wy = specialOnY

            assetType = -1
            assetId = 9000000 + wx * 1000 + wy
            assetZone = zoneNr
            hexZone = zoneNr
            assetPublic = 0
            ' For perks and free folk, control comes straight from the hex owner, and the hex
            ' counts as belonging to the viewed zone.
            assetControl = game.Data.MapObj(0).HexObj(wx, wy).Regime

        ElseIf assetRow >= 15000000 And assetRow < 16000000 Then
            'FREE FOLK
            freeFolk = specialType
            ' Codes from 15,000,000 to 15,999,999 mark free folk. specialType holds the settlement
            ' size in hundreds and is rendered later as freeFolk * 100 people.
            wx = specialOnX
            wy = specialOnY

            assetType = -1
            assetId = 15000000 + wx * 1000 + wy
            assetZone = zoneNr
            hexZone = zoneNr
            assetPublic = 0
            assetControl = game.Data.MapObj(0).HexObj(wx, wy).Regime

        Else

            hexPerkId = -1
            ' A regular asset row: column 9 is the unique asset id, 1 the asset type, 3 and 4 the
            ' hex, and 0 the owning zone. assetGroup and assetPublic come from columns 3 and 5 of
            ' the asset type row.
            assetId = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 9))

            assetType = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 1))
            assetGroup = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 3))

            wx = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 3))
            wy = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 4))
            assetPublic = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 5))

            ' hexZone is the zone the hex lies in, taken from the "Zones" hex library variable,
            ' while assetZone is the zone the asset is registered to. When the two differ, the
            ' card is drawn as delegated or evacuated.
            hexZone = game.EventRelatedObj.CheckLibVarHex(wx, wy, stringSlot, "Zones")

            assetControl = game.Data.MapObj(0).HexObj(wx, wy).Regime

            assetZone = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 0))

        End If

        hexControl = game.Data.MapObj(0).HexObj(wx, wy).Regime

        'Is city?
        zoneLocId = Val(game.Data.StringListObj(slotZones).GetData(0, zoneNr, 6))

        zoneLocNr = -1
        zoneLocX = -1
        zoneLocY = -1

        If zoneLocId > 0 Then

            zoneLocNr = game.HandyFunctionsObj.GetLocationByID(zoneLocId)
            If zoneLocNr > -1 Then
                zoneLocX = game.Data.LocObj(zoneLocNr).X
                zoneLocY = game.Data.LocObj(zoneLocNr).Y
            Else
                ' An id that matches no location is treated as no city. zoneLocNr stays -1, which
                ' is what the top-label code checks.
                zoneLocId = 0
            End If

        End If

        ' Defaults for perk and free folk cards. assetNeed is not reset here, so code that reads
        ' it for those cards sees the variable's default of 0.
        productionItem = 0
        publicType = 0
        maintained = 0
        assetPerc = 0
        damage = 0
        efficiency = 0
        assetTypeName = ""
        infoText = ""

        leaderId = 0
        featTypeId = 0

        ' Only with politics enabled is a leader feat looked up. The first feat row whose column 2
        ' matches this asset id supplies the leader (column 0) and the feat type (column 1).
        If politicsEnabled And assetId > 0 Then
            tInt = Val(game.Data.StringListObj(slotCharFeat).FindRow(2, assetId))
            If tInt > -1 Then
                leaderId = Val(game.Data.StringListObj(slotCharFeat).Data(tInt, 0))
                featTypeId = Val(game.Data.StringListObj(slotCharFeat).Data(tInt, 1))
            End If
        End If

        ' assetType is -1 for perks and free folk, so only real asset rows enter this branch.
        If assetType > 0 Then

            productionItem = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 25))
            publicType = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 5))

            ' Asset row columns: 13 upkeep percent, 11 construction or production percent, 6
            ' damage points, 15 efficiency, and 8 a value that is above 0 while the asset is under
            ' construction.
            maintained = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 13))
            assetPerc = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 11))
            damage = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 6))
            efficiency = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 15))
            assetNeed = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 8))
            assetClass = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 2))

            locName = game.Data.StringListObj(slotAssets).Data(assetRow, 10)
            ' If the asset's hex holds a location that is not the zone city, that location's name
            ' replaces column 10. It is written back into the asset list, so the change outlives
            ' this draw.
            If game.Data.MapObj(0).HexObj(wx, wy).Location > -1 And hexZone > 0 AndAlso CInt(Val(game.Data.StringListObj(slotZones).GetData(0, hexZone, 6))) <> game.Data.LocObj(game.Data.MapObj(0).HexObj(wx, wy).Location).ID Then
                locName = game.Data.LocObj(game.Data.MapObj(0).HexObj(wx, wy).Location).Name
                game.Data.StringListObj(slotAssets).Data(assetRow, 10) = locName
            End If

            'ASSET TYPE INFO
            tStr = game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
            shortName = game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 12)

            assetMode = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 5))

            ' This text becomes the body of the whole-card tooltip registered at the end of the
            ' method.
            If assetPublic = 1 Then
                text = "Public Asset" & vbCrLf
            Else
                text = "Private Asset" & vbCrLf
            End If

            'ZONE BELONGING:
            tId = Val(game.Data.StringListObj(slotAssets).Data(assetRow, 0))

            ' A row whose zone differs from the viewed zone is either evacuated (the hex is no
            ' longer held by the player whose turn it is) or owned by another zone. A home asset
            ' in a zone of another regime, on a hex held by the current player, is also reported
            ' as evacuated.
            If tId <> zoneNr Then 'Asset is not at home
                If hexControl <> game.Data.Turn Then
                    'flee
                    text = text & "Is an evacuated asset. Cannot be used." & vbCrLf
                Else
                    text = text & "Belongs to zone: " & game.Data.StringListObj(slotZones).GetData(0, tId, 7) & "." & vbCrLf
                End If

            ElseIf wRegNr <> game.Data.Turn And hexControl = game.Data.Turn Then

                'flee
                text = text & "Is an evacuated asset. Cannot be used." & vbCrLf

            End If

            ' tInt counts matching log lines, so that the heading is added once before the first
            ' entry. Only log rows for this asset with kind 1 or 2 are listed.
            tInt = 0
            If usePreviewMode = False Then
                For tCou = 0 To game.Data.StringListObj(slotAssetLog).Length
                    If CInt(Val(game.Data.StringListObj(slotAssetLog).Data(tCou, 0))) = assetId AndAlso (CInt(Val(game.Data.StringListObj(slotAssetLog).Data(tCou, 1))) = 2 Or CInt(Val(game.Data.StringListObj(slotAssetLog).Data(tCou, 1))) = 1) Then
                        If tInt = 0 Then text = text & vbCrLf & "Problems or Special Modifiers:"
                        tInt = tInt + 1
                        logReason = game.Data.StringListObj(slotAssetLog).Data(tCou, 2)
                        text = text & vbCrLf & "• " & logReason
                    End If
                Next
            End If

            'CONSTRUCTION DETAIL
            If usePreviewMode = False Then
                ' Under construction, each paid row for this asset with a positive amount prints
                ' "paid of needed". Kind 1 rows are items, named from the item type list; kind 2
                ' rows are currencies, named by their key.
                If assetNeed > 0 Then 'Under construction
                    text = text & vbCrLf & vbCrLf & "Construction costs paid so far:" & vbCrLf
                    'Find item paid
                    tCount = 0
                    For tCou2 = 0 To game.Data.StringListObj(slotPaid).Length
                        If assetId = CInt(Val(game.Data.StringListObj(slotPaid).Data(tCou2, 0))) Then

                            tInt = Val(game.Data.StringListObj(slotPaid).Data(tCou2, 1))
                            tValue = Val(game.Data.StringListObj(slotPaid).Data(tCou2, 3))
                            If tValue > 0 Then
                                tCount = tCount + 1
                                If tInt = 1 Then
                                    'Item
                                    tInt2 = Val(game.Data.StringListObj(slotPaid).Data(tCou2, 2))

                                    ' The base requirement is looked up in the construction list
                                    ' by asset type plus item (or currency key), then multiplied
                                    ' by column 13 of the asset type. For example, 40 needed with
                                    ' a factor of 3 prints "of 120".
                                    constructionNeeded = Val(game.Data.StringListObj(slotConstruction).GetData3(0, assetType, 1, 2, 2, tInt2, 3))
                                    tFactor = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 13))

                                    constructionNeeded = constructionNeeded * tFactor

                                    text = text & "• " & tValue.ToString & " of " & constructionNeeded.ToString & " " & game.Data.StringListObj(slotItemType).GetData(0, tInt2, 1) & vbCrLf
                                ElseIf tInt = 2 Then
                                    'Currency
                                    constructionNeeded = Val(game.Data.StringListObj(slotConstruction).GetData3(0, assetType, 1, 3, 2, game.Data.StringListObj(slotPaid).Data(tCou2, 2), 3))
                                    tFactor = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 13))
                                    constructionNeeded = constructionNeeded * tFactor
                                    'Adjust figures for pop/workerpoints
                                    If InStr(game.Data.StringListObj(slotPaid).Data(tCou2, 2).ToLower, "poppoints") > 0 Then
                                        tValue = tValue * 100
                                        constructionNeeded = constructionNeeded * 100
                                    End If
                                    If InStr(game.Data.StringListObj(slotPaid).Data(tCou2, 2).ToLower, "workerpoints") > 0 Then
                                        tValue = tValue * 100
                                        constructionNeeded = constructionNeeded * 100
                                    End If
                                    text = text & "• " & tValue.ToString & " of " & constructionNeeded.ToString & " " & game.Data.StringListObj(slotPaid).Data(tCou2, 2) & vbCrLf
                                End If
                            End If
                        End If
                    Next
                    ' tCount counts only rows with a positive amount, so a list with zero-value
                    ' rows still reports that nothing was paid.
                    If tCount = 0 Then
                        text = text & "• Nothing has been paid yet" & vbCrLf
                    End If

                End If
            End If

            ' When the hex is held by another regime, the tooltip is replaced with the asset
            ' type's description from column 1, which hides problems and costs.
            If assetControl <> game.Data.Turn Then
                text = tStr
            End If

            eventPicNr = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 8))

            assetTypeName = tStr

            infoText = text

        ElseIf hexPerkId > 0 Then
            'HEX PERK
            eventPicNr = game.Data.StringListObj(slotPerks).GetData(0, hexPerkId, 13)
            assetClass = 0
            text = ""
            tStr = ""
            locName = ""
            shortName = game.Data.StringListObj(slotPerks).GetData(0, hexPerkId, 1)

            assetTypeName = shortName

            infoText = game.Data.StringListObj(slotPerks).GetData(0, hexPerkId, 7) & vbCrLf & vbCrLf
            infoText = infoText & "A Hex Perk is completely independent from your Public and Private Economy and delivers as long as it is connected to the Zone City."

        ElseIf freeFolk > 0 Then
            'FREE FOLK
            eventPicNr = game.Data.FindEventPic(77, "SE_Asset")

            assetClass = 0

            If freeFolk <= 99 Then
                assetClass = 1
            ElseIf freeFolk <= 299 Then
                assetClass = 2
            Else
                assetClass = 3
            End If

            text = ""
            tStr = ""
            locName = ""
            ' Sizes of 1000 or more get a thousands separator inserted by hand: freeFolk 25 gives
            ' "2500", which becomes "2.500 Free Folk".
            shortName = CStr(freeFolk * 100)

            If freeFolk * 100 >= 1000 Then
                shortName = Left(shortName, shortName.Length - 3) & "." & Right(shortName, 3)
            End If

            shortName = shortName & " Free Folk"

            assetTypeName = shortName

            locName = game.Data.MapObj(0).HexObj(wx, wy).SmallLabel

            infoText = "There is a settlement of " & (freeFolk * 100).ToString & " Free Folk in Hex " & wx.ToString & "," & wy.ToString & ". Free Folk can reinforce your Population if Happiness is good."

        End If

        ' When a leader feat badge is drawn in the top-left corner, the delegation icon drawn
        ' later is shifted right by 112 pixels to clear it.
        portraitOffset = 0
        If leaderId > 0 And featTypeId > 0 Then
            portraitOffset = 112
        End If

        ' The selected asset gets a brighter background. Tints are tested in order: delegated to
        ' this zone, evacuated from it, perk, free folk, public, private.
        If game.EditObj.se1_SelectAssetButton = assetId Then
            'Highlighted
            If assetZone <> zoneNr And hexZone = zoneNr Then
                'Assign to this Zone
                tCol = Color.FromArgb(255, 195, 195, 225)
                ' Each channel argument is -1 plus the colour component over 255. White gives 0,
                ' and 195 gives about -0.235, so lighter colours give values closer to 0.
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1 + CSng(tCol.R / 255), -1 + CSng(tCol.G / 255), -1 + CSng(tCol.B / 255), 1)

            ElseIf assetZone = zoneNr And hexZone <> zoneNr Then
                'flee
                'Code to identify due to slight color
                tCol = Color.FromArgb(255, 235, 215, 235)
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1 + CSng(tCol.R / 255), -1 + CSng(tCol.G / 255), -1 + CSng(tCol.B / 255), 1)
            Else
                If hexPerkId > 0 Then

                    tCol = Color.FromArgb(255, 235, 235, 195)

                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1 + CSng(tCol.R / 255), -1 + CSng(tCol.G / 255), -1 + CSng(tCol.B / 255), 1)

                ElseIf freeFolk > 0 Then

                    tCol = Color.FromArgb(255, 215, 215, 175)
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1 + CSng(tCol.R / 255), -1 + CSng(tCol.G / 255), -1 + CSng(tCol.B / 255), 1)

                ElseIf assetPublic = 1 Then
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty)

                Else

                    ' game.seColBrown is a shared game field, not a local. Writing it here also
                    ' changes the mode-corner tint and the top-label colour later in this method.
                    game.seColBrown = Color.FromArgb(255, 255, 235, 215)
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1 + CSng(game.seColBrown.R / 255), -1 + CSng(game.seColBrown.G / 255), -1 + CSng(game.seColBrown.B / 255), 1)

                End If
            End If
        Else
            'Base Background
            If assetZone <> zoneNr And hexZone = zoneNr Then
                'Assign to this Zone
                tCol = Color.FromArgb(255, 195, 195, 225)
                ' Unselected delegated and evacuated backgrounds subtract a further 0.1 per
                ' channel: 195 gives about -0.335 instead of -0.235.
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1.1 + CSng(tCol.R / 255), -1.1 + CSng(tCol.G / 255), -1.1 + CSng(tCol.B / 255), 1)

            ElseIf assetZone = zoneNr And hexZone <> zoneNr Then
                'flee
                'Code to identify due to slight color
                tCol = Color.FromArgb(255, 235, 215, 235)
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1.1 + CSng(tCol.R / 255), -1.1 + CSng(tCol.G / 255), -1.1 + CSng(tCol.B / 255), 1)

            Else
                If hexPerkId > 0 Then

                    tCol = Color.FromArgb(255, 235, 235, 195)

                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1 + CSng(tCol.R / 255), -1 + CSng(tCol.G / 255), -1 + CSng(tCol.B / 255), 1)

                ElseIf freeFolk > 0 Then

                    tCol = Color.FromArgb(255, 215, 215, 175)
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1 + CSng(tCol.R / 255), -1 + CSng(tCol.G / 255), -1 + CSng(tCol.B / 255), 1)

                ElseIf assetPublic = 1 Then
                    ' -0.1 on each channel matches the -1.1 + 255/255 formula applied to white, so
                    ' unselected public assets follow the same offset as the tinted cases.
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -0.1, -0.1, -0.1, 1)
                Else

                    game.seColBrown = Color.FromArgb(255, 255, 235, 215)

                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBACKGROUND, 0), tx, ty, -1.1 + CSng(game.seColBrown.R / 255), -1.1 + CSng(game.seColBrown.G / 255), -1.1 + CSng(game.seColBrown.B / 255), 1)

                End If
            End If

        End If

        ' The event picture holds a horizontal strip of frames. The class is clamped to 1..5 and
        ' turned into a zero-based frame index.
        If eventPicNr > 0 Then
            'EVENT PIC
            tInt = assetClass
            If tInt > 5 Then tInt = 5
            If tInt < 1 Then tInt = 1
            tInt = tInt - 1

            ' Each frame is 134 pixels apart with a 2-pixel margin. Class 3 gives index 2 and a
            ' source x of 270, copied as 131 by 111 pixels to the card at offset 12, 40.
            tInt2 = 2 + tInt * 134
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(eventPicNr), 0), New Rectangle(tInt2, 2, 131, 111), New Rectangle(tx + 12, ty + 40, 131, 111))

        End If

        ' The border is tested in a different order from the background: here public comes before
        ' perk and free folk, while the selected branch below tests public after them.
        If game.EditObj.se1_SelectAssetButton <> assetId Then
            'Border
            If assetZone <> zoneNr And hexZone = zoneNr Then
                'Assign to this Zone
                borderColor = Color.FromArgb(255, 195, 195, 225)
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDER, 0), tx, ty, -1 + CSng(borderColor.R / 255), -1 + CSng(borderColor.G / 255), -1 + CSng(borderColor.B / 255), 1)

            ElseIf assetZone = zoneNr And hexZone <> zoneNr Then
                'flee
                'Code to identify due to slight color
                borderColor = Color.FromArgb(255, 235, 215, 235)
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDER, 0), tx, ty, -1 + CSng(borderColor.R / 255), -1 + CSng(borderColor.G / 255), -1 + CSng(borderColor.B / 255), 1)

            Else
                ' Public assets draw the border untinted.
                If assetPublic = 1 Then
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDER, 0), tx, ty)
                ElseIf hexPerkId > 0 Then

                    borderColor = Color.FromArgb(255, 235, 235, 195)
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDER, 0), tx, ty, -1 + CSng(borderColor.R / 255), -1 + CSng(borderColor.G / 255), -1 + CSng(borderColor.B / 255), 1)

                ElseIf freeFolk > 0 Then

                    borderColor = Color.FromArgb(255, 215, 215, 175)

                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDER, 0), tx, ty, -1 + CSng(borderColor.R / 255), -1 + CSng(borderColor.G / 255), -1 + CSng(borderColor.B / 255), 1)

                Else
                    game.seColBrown = Color.FromArgb(255, 245, 225, 205)
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDER, 0), tx, ty, -1 + CSng(game.seColBrown.R / 255), -1 + CSng(game.seColBrown.G / 255), -1 + CSng(game.seColBrown.B / 255), 1)
                End If
            End If

        Else
            'HIGHLIGHT Asset Control Code in blueish
            If assetZone <> zoneNr And hexZone = zoneNr Then
                'Assign to this Zone
                borderColor = Color.FromArgb(255, 215, 215, 235)
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERHIGH, 0), tx, ty, -1 + CSng(borderColor.R / 255), -1 + CSng(borderColor.G / 255), -1 + CSng(borderColor.B / 255), 1)

            ElseIf assetZone = zoneNr And hexZone <> zoneNr Then
                'flee
                'Code to identify due to slight color
                borderColor = Color.FromArgb(255, 235, 215, 235)
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERHIGH, 0), tx, ty, -1 + CSng(borderColor.R / 255), -1 + CSng(borderColor.G / 255), -1 + CSng(borderColor.B / 255), 1)

            Else
                If hexPerkId > 0 Then
                    borderColor = Color.FromArgb(255, 235, 235, 195)
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERHIGH, 0), tx, ty, -1 + CSng(borderColor.R / 255), -1 + CSng(borderColor.G / 255), -1 + CSng(borderColor.B / 255), 1)

                ElseIf freeFolk > 0 Then

                    borderColor = Color.FromArgb(255, 215, 215, 175)
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERHIGH, 0), tx, ty, -1 + CSng(borderColor.R / 255), -1 + CSng(borderColor.G / 255), -1 + CSng(borderColor.B / 255), 1)

                ElseIf assetPublic = 1 Then
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERHIGH, 0), tx, ty)

                Else
                    game.seColBrown = Color.FromArgb(255, 245, 225, 205)
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERHIGH, 0), tx, ty, -1 + CSng(game.seColBrown.R / 255), -1 + CSng(game.seColBrown.G / 255), -1 + CSng(game.seColBrown.B / 255), 1)

                End If
            End If
        End If

        ' If the linked leader's column 5 is below 1, the feat row for this leader, feat type and
        ' asset is deleted from the feat list. leaderId is set to -1 so that no badge or feat
        ' tooltip is produced.
        If leaderId > 0 And featTypeId > 0 Then
            slotCharacters = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
            leaderAlive = Val(game.Data.StringListObj(slotCharacters).GetData(0, leaderId, 5))
            If leaderAlive < 1 Then
                tInt = game.Data.StringListObj(slotCharFeat).FindRow3(0, leaderId, 1, featTypeId, 2, assetId)
                If tInt > -1 Then
                    game.Data.StringListObj(slotCharFeat).RemoveRow(tInt)
                End If
                leaderId = -1
                featTypeId = 0
            End If
        End If

        ' The badge is a 28 by 27 corner frame stretched to 31 by 41 at the card's top-left, with
        ' a 25 by 35 leader portrait drawn 3 pixels inside it.
        If leaderId > 0 And featTypeId > 0 Then
            'DRAW LEADER FEAT SYMBOL
            DrawMod.DrawSimplePart2Coloured(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERCORNER, 0), New Rectangle(0, 0, 28, 27), New Rectangle(tx - 2, ty - 3, 31, 41), 1, 1, 1, 1)
            DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawLeaderPortrait(leaderId, 25, 35, False, 0, -1, -1, -1, -1, -1, -1, -1, False, False, -1), tx - 2 + 3, ty - 3 + 3)

            slotFaction = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
            slotChars = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
            'Faction
            factionId = Val(game.Data.StringListObj(slotChars).GetData(0, leaderId, 13))
            factionName = game.Data.StringListObj(slotFaction).GetData(0, factionId, 4)
            featNameText = game.Data.StringListObj(SlotCharFeatType).GetData(0, featTypeId, 1)
            'Short Description
            featDescText = game.Data.StringListObj(SlotCharFeatType).GetData(0, featTypeId, 2)

            'Leader Name
            leaderName = game.EventRelatedObj.GetLeaderName(leaderId, True)

            featName = featNameText
            featDesc = featDescText & vbCrLf & vbCrLf & "Leader Feat of: " & leaderName & "."
            If factionId > 0 Then
                featDesc = featDesc & vbCrLf & "of Faction: " & factionName & "."
            End If
            'Positive Negative Neutral
            featKind = Val(game.Data.StringListObj(SlotCharFeatType).GetData(0, featTypeId, 11))

            featSymbol = ""
            If featKind = 1 Then
                'Positive Feat
                featSymbol = "💎"
                featCol = game.seColYellow
                featTextCol = Color.Black
            End If
            If featKind = 2 Then
                'Negative Feat
                featSymbol = "⚠" & ChrW(&HFE0F)
                featCol = game.seColRed
                featTextCol = Color.White
            End If
            If featKind = 3 Then
                'War feat
                featSymbol = "🔥"
                featCol = game.seColGray
                featTextCol = Color.White
            End If
            If featKind = 4 Then
                'Culture
                featSymbol = "🌸"
                featCol = game.seColWhite
                featTextCol = Color.Black
            End If
            If featKind = 5 Then
                'Economy
                featSymbol = "💲"
                featCol = game.seColGreen
                featTextCol = Color.Black
            End If
            If featKind = 6 Then
                'Legal
                featSymbol = "⚖"
                featCol = game.seColBrown
                featTextCol = Color.White
            End If
            If featKind = 7 Then
                'Tradition
                featSymbol = "🗿"
                featCol = game.seColWhite
                featTextCol = Color.Black
            End If
            If featKind = 8 Then
                'Ancient
                featSymbol = "🏰"
                featCol = game.seColBlue
                featTextCol = Color.White
            End If
            If featKind = 9 Then
                featSymbol = "🏅"
                featCol = game.seColWhite
                featTextCol = Color.Black
            End If

            ' The feat colour is passed through LightenColor with -50 before drawing.
            featCol = DrawMod.LightenColor(featCol, -50)

            ' The symbol is drawn twice in the text colour, offset by one pixel, and then once in
            ' the feat colour on top, so the text colour shows as an edge around it.
            DrawMod.DrawTextColouredConsole(g, featSymbol, DrawMod.TGame.symbolFont1, tx + 24, ty - 3, featTextCol)
            DrawMod.DrawTextColouredConsole(g, featSymbol, DrawMod.TGame.symbolFont1, tx + 25, ty - 4, featTextCol)
            DrawMod.DrawTextColouredConsole(g, featSymbol, DrawMod.TGame.symbolFont1, tx + 25, ty - 3, featCol)

        End If

        'Upkeep, construction/production and damage bars
        If usePreviewMode = False Then

            If assetType > 0 Then

                ' Bars are filled only for the viewer's own zone, but the tooltip regions below
                ' are registered in either case.
                If maintained > 0 And wRegNr = game.Data.Turn Then
                    ' The bar is 63 pixels tall and filled from the bottom: 50% upkeep gives 31.5,
                    ' which rounds to 32, drawn from y 107 + 31. The colour is lightened by
                    ' maintained - 100, so lower upkeep gives a lower value.
                    tInt = 63 * maintained / 100

                    bCol2 = game.seColYellow
                    bCol2 = DrawMod.LightenColor(bCol2, -100 + maintained)
                    tCol = DrawMod.LightenColor(bCol2, -100)
                    DrawMod.DrawBlockGradient2(g, tx + 147, ty + 107 + (63 - tInt), 3, tInt, bCol2, tCol)

                End If
                tWindow.AddMouse(New Rectangle(tx + 145, ty + 107, 7, 63), "Upkeep: " & maintained.ToString & "%", "...", -1, -1)

                If assetNeed > 0 Then
                    'Under construction
                    If assetPerc > 0 And wRegNr = game.Data.Turn Then
                        tInt = 63 * assetPerc / 100

                        bCol2 = game.seColBlue

                        bCol2 = DrawMod.LightenColor(bCol2, -100 + assetPerc)

                        tCol = DrawMod.LightenColor(bCol2, -100)

                        DrawMod.DrawBlockGradient2(g, tx + 147, ty + 34 + (63 - tInt), 3, tInt, bCol2, tCol)

                    End If
                    tWindow.AddMouse(New Rectangle(tx + 145, ty + 34, 7, 63), "Construction: " & assetPerc.ToString & "%", "...", -1, -1)

                Else
                    'In Use
                    If assetPerc > 0 And wRegNr = game.Data.Turn Then
                        ' In use, the green bar is scaled by efficiency when it is set. 80% with
                        ' efficiency 50 gives 63 * 40 / 100 = 25 pixels. The tooltip still reports
                        ' the raw 80%.
                        tInt = 63 * assetPerc / 100
                        If efficiency > 0 Then
                            tInt = 63 * (assetPerc * efficiency / 100) / 100
                        End If

                        bCol2 = game.seColGreen

                        bCol2 = DrawMod.LightenColor(bCol2, -100 + assetPerc)

                        tCol = DrawMod.LightenColor(bCol2, -100)

                        DrawMod.DrawBlockGradient2(g, tx + 147, ty + 34 + (63 - tInt), 3, tInt, bCol2, tCol)

                    End If
                    tWindow.AddMouse(New Rectangle(tx + 145, ty + 34, 7, 63), "Production: " & assetPerc.ToString & "%", "...", -1, -1)

                End If

                ' The damage bar on the left edge is 137 pixels tall and reaches full height at
                ' 200 points per asset class. Class 2 with 100 damage gives 137 * 100 / 400 = 34
                ' pixels.
                If damage > 0 Then
                    tInt = (137 * Math.Min(200 * assetClass, damage)) / (200 * assetClass)
                    bCol2 = game.seColRed
                    ' The lightening amount is the damage ratio rounded, so it moves from 0 to -1
                    ' only when the ratio is at least a half.
                    bCol2 = DrawMod.LightenColor(bCol2, -CInt(Math.Min(200 * assetClass, damage) / (200 * assetClass)))
                    tCol = DrawMod.LightenColor(bCol2, -100)
                    DrawMod.DrawBlockGradient2(g, tx + 4, ty + 34 + (137 - tInt), 3, tInt, bCol2, tCol)

                End If
                ' For class 2 the tooltip reads inoperable at 400 points and certain loss at 1400.
                tWindow.AddMouse(New Rectangle(tx + 2, ty + 34, 7, 137), "Damage to Asset", "Damage: " & damage.ToString & " pts" & vbCrLf & "Completely inoperable at " & (200 * assetClass).ToString & " points." & vbCrLf & "100% certain loss of Asset at " & (1000 + 200 * assetClass).ToString & " points.", -1, -1)

            End If
        End If

        ' Labels longer than 18 characters are cut to 18 and end with a period.
        bottomName = shortName

        If bottomName.Length > 18 Then
            bottomName = Left(bottomName, 18) & "."
        End If

        'Fix so buildings and projects fit
        If assetType > 0 And assetClass > 0 Then
            bottomName = shortName
            If bottomName.Length > 16 Then
                bottomName = Left(bottomName, 16) & "."
            Else
                bottomName = bottomName & " "
            End If
            bottomName = bottomName & game.HandyFunctionsObj.GetRomanNumerical(assetClass)
        End If

        DrawMod.DrawTextColouredConsoleCenter(g, bottomName, DrawMod.TGame.BradatroFont7, tx + 78, ty + 174, DrawMod.TGame.seColGray)

        'Asset mode corner
        If assetNeed = 0 And assetType > 0 And (game.Data.FOWOn = False Or wRegNr = game.Data.Turn) Then

            text = ""
            tStr = ""

            ' The corner sheet has 28-pixel frames: x 0 is the tinted base, 28 active, 56
            ' mothballed (mode -1) and 84 closed (mode -2). Any other mode value counts as active.
            DrawMod.DrawSimplePart2Coloured(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERCORNER, 0), New Rectangle(0, 0, 28, 27), New Rectangle(tx + 131, ty + 0, 28, 27), -1 + CSng(game.seColBrown.R / 255), -1 + CSng(game.seColBrown.G / 255), -1 + CSng(game.seColBrown.B / 255), 1)

            If assetMode = -1 Then
                text = "Mode: Mothballed"
                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERCORNER, 0), New Rectangle(56, 0, 28, 27), New Rectangle(tx + 131, ty + 0, 28, 27))
            ElseIf assetMode = -2 Then
                text = "Mode: Closed"
                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERCORNER, 0), New Rectangle(84, 0, 28, 27), New Rectangle(tx + 131, ty + 0, 28, 27))
            Else
                text = "Mode: Active"
                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.SE1_ASSETBORDERCORNER, 0), New Rectangle(28, 0, 28, 27), New Rectangle(tx + 131, ty + 0, 28, 27))
            End If
            tWindow.AddMouse(New Rectangle(tx + 131, ty + 0, 28, 27), "", text, -1, -1)

        End If

        ' The top label defaults to "City" when the asset sits on the zone city's hex. Otherwise
        ' it is the stored location name, if the asset group is at least 1 and the name is longer
        ' than one character.
        topName = ""

        If zoneLocNr > -1 Then
            If game.Data.LocObj(zoneLocNr).X = wx And game.Data.LocObj(zoneLocNr).Y = wy Then
                topName = "City"
            Else
                If assetGroup >= 1 And locName.Length > 1 Then
                    topName = locName
                End If
            End If
        Else
            If assetGroup >= 1 And locName.Length > 1 Then
                topName = locName
            End If
        End If
        'Specific Zone Assign
        If assetZone <> hexZone And zoneNr = hexZone Then
            'RECEIVED ASSIGNED
            topName = "DELEGATED"
            tValue = game.Data.FindSmallPic(165, "SE_Graphics")

            If tValue > -1 Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(tValue), 1), tx - 35 + portraitOffset, ty - 3)
            End If
        End If
        If assetZone <> hexZone And zoneNr = assetZone Then
            topName = game.Data.StringListObj(slotZones).GetData(0, hexZone, 7)
            tValue = game.Data.FindSmallPic(165, "SE_Graphics")

            If tValue > -1 Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(tValue), 1), tx - 35 + portraitOffset, ty - 3)
            End If
        End If

        ' Perks are labelled HEX PERK unless the hex's name library variable points at a non-empty
        ' entry in the hex name list.
        If hexPerkId > 0 Then
            topName = "HEX PERK"
            tInt = game.Data.MapObj(0).HexObj(wx, wy).GetHexLibVarValue(hexNameLibVar)

            'hexName
            If tInt > 0 Then
                locName = game.Data.StringListObj(slotHexNames).GetData(0, tInt, 1)
                If locName.Length > 0 Then topName = locName
            End If
        End If
        ' For free folk, locName holds the hex's small label set earlier, so the settlement is
        ' titled by it, even when that label is empty.
        If freeFolk > 0 Then
            If freeFolk > 0 Then topName = locName
        End If

        ' The label is shown in upper case, gray for public assets and in half-intensity brown
        ' otherwise. The brown comes from the seColBrown value current at this point.
        If topName.Length > 0 Then
            topName = topName.ToUpper
            If assetPublic = 1 Then
                DrawMod.DrawTextColouredConsoleCenterEmbossed(g, topName, DrawMod.TGame.BradatroFont7, tx + 78, ty + 2, Color.Gray)
            Else
                DrawMod.DrawTextColouredConsoleCenterEmbossed(g, topName, DrawMod.TGame.BradatroFont7, tx + 78, ty + 2, Color.FromArgb(255, game.seColBrown.R / 2, game.seColBrown.G / 2, game.seColBrown.B / 2))
            End If
        End If

        ' Detail rows are sorted into these lists by their code. The up lists drive the input
        ' grid, and simpleProduced drives the output grid.
        simpleUp = New SimpleStringList
        simpleDown = New SimpleStringList
        simpleProdSurplus = New SimpleStringList
        simpleConsumeNeeded = New SimpleStringList
        simpleConsume = New SimpleStringList
        simpleProduced = New SimpleStringList
        simpleUp2 = New SimpleStringList
        simpleDown2 = New SimpleStringList

        tx2 = tx
        ty2 = ty

        hasLegacy = False

        ' A perk produces one output. Column 2 is its kind, 3 its key or item number, and 5 its
        ' amount. Kind 1 maps to picture lookup 3, kind 2 to lookup 1, and kind 3 to lookup 2 by
        ' item type.
        If hexPerkId > 0 And (game.Data.FOWOn = False Or wRegNr = game.Data.Turn) Then
            'Perk info
            tc = Val(game.Data.StringListObj(slotPerks).GetData(0, hexPerkId, 2))
            locName = game.Data.StringListObj(slotPerks).GetData(0, hexPerkId, 3)
            tc2 = Val(locName)

            valueStr = game.Data.StringListObj(slotPerks).GetData(0, hexPerkId, 5)
            tc4 = Val(valueStr)

            ' The amount is kept only if it survives a round trip: "12" stays 12, but "12.5" reads
            ' as 12, prints as "12", does not match, and becomes 0.
            If tc4.ToString <> valueStr Then tc4 = 0

            If tc = 1 Then
                text = locName
                perkTypeValue = 3
            End If
            If tc = 3 Then
                text = game.Data.StringListObj(slotItemType).GetData(0, tc2, 1)
                perkTypeValue = 2
            End If
            If tc = 2 Then
                text = locName
                perkTypeValue = 1
            End If

            If tc >= 1 And tc <= 3 Then
                simpleProduced.AddWeight(text, tc4, perkTypeValue, tc2, 0, 0, 0, True, False)
            End If

        End If

        If assetType > 0 And (game.Data.FOWOn = False Or wRegNr = game.Data.Turn) Then

            'DETAILS
            'Are there details for this Asset....
            For tCou3 = 0 To game.Data.StringListObj(slotDetail).Length
                tId = Val(game.Data.StringListObj(slotDetail).Data(tCou3, 0))
                If tId = assetId Then

                    tType = Val(game.Data.StringListObj(slotDetail).Data(tCou3, 1))
                    tc = Val(game.Data.StringListObj(slotDetail).Data(tCou3, 2))
                    tc2 = Val(game.Data.StringListObj(slotDetail).Data(tCou3, 3))

                    locName = game.Data.StringListObj(slotDetail).Data(tCou3, 3)

                    tc3 = Val(game.Data.StringListObj(slotDetail).Data(tCou3, 4)) 'Perc

                    If tc = 5 Then
                        'Legacy
                        hasLegacy = True
                    End If

                End If
            Next

            ' In the second pass, each detail row for this asset sets a label from its type: types
            ' 1, 3, 5 and 6 use the stored key, type 2 the item type name, and type 4
            ' "Construction". The code in column 2 then chooses the target lists.
            For tCou4 = 0 To game.Data.StringListObj(slotDetail).Length
                tId = Val(game.Data.StringListObj(slotDetail).Data(tCou4, 0))
                If tId = assetId Then

                    tType = Val(game.Data.StringListObj(slotDetail).Data(tCou4, 1))
                    tc = Val(game.Data.StringListObj(slotDetail).Data(tCou4, 2))
                    tc2 = Val(game.Data.StringListObj(slotDetail).Data(tCou4, 3))

                    locName = game.Data.StringListObj(slotDetail).Data(tCou4, 3)

                    tc3 = Val(game.Data.StringListObj(slotDetail).Data(tCou4, 4)) 'Perc

                    text = ""
                    If tType = 1 Then text = locName
                    If tType = 2 Then text = game.Data.StringListObj(slotItemType).GetData(0, tc2, 1)
                    If tType = 3 Then text = locName
                    If tType = 4 Then text = "Construction"
                    If tType = 6 Or tType = 5 Then text = locName

                    If text.Length > 0 Then
                        ' Only the first letter is upper-cased: "timber" becomes "Timber".
                        text = Left(text, 1).ToUpper & Mid(text, 2)
                    End If

                    ' Code 1 records a surplus and also puts the entry into the input grid. Codes
                    ' 3 and 5 with a positive amount record a demand and also add it to the grid,
                    ' so an input can appear from either source.
                    If tc = 1 And (tc2 > 0 Or locName.Length > 0) Then
                        simpleProdSurplus.AddWeight(text, tc3, tType, tc2, 0, 0, 0, True, False)
                        simpleUp.AddWeight(text, tc3, tType, tc2, 0, 0, 0, True, False)
                    End If

                    If (tc = 3 Or tc = 5) And tc3 > 0 Then
                        simpleDown.AddWeight(text, tc3, tType, 0, 0, 0, 0, True, False)
                        simpleUp.AddWeight(text, tc3, tType, tc2, 0, 0, 0, True, False)
                    End If

                    'Asset Activity Perks/Penalties
                    If tc = 21 Then
                        tInt = simpleDown2.FindNr(text, -1, -1, -1, -1, -1)
                        If tc3 > 100 Then tc3 = 100
                        If tInt < 0 Then
                            simpleDown2.AddWeight(text, tc3, tType, tc2, 0, 0, 0, True, False)
                        Else
                            If tc3 < simpleDown2.Weight(tInt) Then simpleDown2.Weight(tInt) = tc3
                        End If
                    End If

                    If tc = 23 Or tc = 25 Then
                        tInt = simpleUp2.FindNr(text, -1, -1, -1, -1, -1)
                        If tc3 > 100 Then tc3 = 100
                        If tInt < 0 Then
                            simpleUp2.AddWeight(text, tc3, tType, tc2, 0, 0, 0, True, False)
                        Else
                            If tc3 < simpleUp2.Weight(tInt) Then simpleUp2.Weight(tInt) = tc3
                        End If
                    End If

                    ' Code 2 records amounts consumed, codes 4 and 6 amounts needed, and codes 14
                    ' and 16 outputs shown in the lower grid.
                    If tc = 2 Then
                        simpleConsume.AddWeight(text, tc3, tType, tc2, 0, 0, 0, True, False)
                    End If

                    If tc = 4 Or tc = 6 Then
                        simpleConsumeNeeded.AddWeight(text, tc3, tType, tc2, 0, 0, 0, True, False)
                    End If

                    If tc = 14 Or tc = 16 Then
                        simpleProduced.AddWeight(text, tc3, tType, tc2, 0, 0, 0, True, False)
                    End If

                End If
            Next

            ' Sorting sets the order in which produced outputs fill the grid, so that with more
            ' than six entries those beyond the sixth are not drawn.
            simpleDown.ReverseSort()
            simpleConsumeNeeded.ReverseSort()
            simpleProduced.ReverseSort()
        End If
        ' The card's top y is saved here and restored before the output grid, so that both grids
        ' use the same base.
        tInt = ty
        If simpleUp.Counter > -1 Then

            ' At most four inputs are drawn, in a two by two grid.
            For tCou5 = 0 To simpleUp.Counter

                If tCou5 <= 3 Then
                    id = simpleUp.Id(tCou5)
                    ' tc is the amount needed, from demand plus any positive surplus. tc2 is the
                    ' amount used, from needed consumption plus consumption.
                    tc = simpleDown.FindWeightById(id) + Math.Max(0, simpleProdSurplus.FindWeightById(id))
                    tc2 = Math.Max(0, simpleConsumeNeeded.FindWeightById(simpleUp.Id(tCou5))) + simpleConsume.FindWeightById(id)

                    ' tc3 is the amount allotted: demand times the up percentage plus surplus
                    ' times the down percentage, each rounded down. Demand 12 at 75% gives 9. It
                    ' is capped at the need.
                    tc3 = Math.Floor(Math.Max(0, simpleDown.FindWeightById(id)) * (simpleUp2.FindWeightById(id) / 100))

                    tc3 = tc3 + Math.Floor(Math.Max(0, simpleProdSurplus.FindWeightById(id)) * (simpleDown2.FindWeightById(id) / 100))
                    If tc2 < 0 Then tc2 = 0
                    If tc3 < 0 Then tc3 = 0
                    If tc3 > tc Then tc3 = tc

                    ' Values within one unit of each other are treated as equal: used 7 with
                    ' allotted 8 shows "7/10" instead of "7(8)/10".
                    If tc2 > 0 And tc3 > 0 And Math.Abs(tc2 - tc3) <= 1 Then tc3 = tc2
                    tStr = tc2.ToString & "/" & tc.ToString

                    If tc3 > tc2 Then tStr = tc2.ToString & "(" & tc3.ToString & ")/" & tc.ToString

                    If id.Length > 15 Then
                        id = Left(id, 15)
                    End If

                    bCol2 = Color.FromArgb(255, 90, 90, 90)
                    ' A need of 0 is raised to 1 so the percentage divisions below cannot divide
                    ' by zero.
                    If tc < 1 Then tc = 1

                    tFactor = (100 * tc3) / tc
                    tValue = (100 * tc2) / tc

                    If tValue > assetPerc Then tValue = assetPerc

                    If tFactor > tValue Then
                        tCount = (188 * tc3) / tc
                    End If

                    tCount = (188 * Math.Max(tc3, tc2)) / tc

                    ' The colour follows the larger of used and allotted as a percentage of need:
                    ' 7 of 10 gives 70 (yellow), below 50 is red, and 100 or more is gray.
                    tValue = (100 * Math.Max(tc3, tc2)) / tc

                    bCol2 = game.seColGray
                    If tValue >= 100 Then bCol2 = game.seColGray
                    If tValue >= 75 And tValue <= 99 Then bCol2 = game.seColYellow
                    If tValue >= 50 And tValue <= 74 Then bCol2 = game.seColYellow
                    If tValue <= 49 Then bCol2 = game.seColRed

                    ' Slots 0 and 2 sit at x + 20 and slots 1 and 3 at x + 80. Slots 2 and 3 form
                    ' the second row at y + 45.
                    tx2 = tx + 20
                    ty2 = ty + 25
                    If tCou5 = 1 Or tCou5 = 3 Then tx2 = tx + 80

                    If tCou5 >= 2 Then
                        ty2 = ty + 45
                    End If

                    ' A lone last entry in an odd-sized grid moves 40 pixels right to centre it.
                    ' Counter is the last index, so 0 means one entry.
                    If tCou5 = 0 And simpleUp.Counter = 0 Then
                        tx2 = tx2 + 40
                    End If
                    If tCou5 = 2 And simpleUp.Counter = 2 Then
                        tx2 = tx2 + 40
                    End If
                    If tCou5 = 4 And simpleUp.Counter = 4 Then
                        tx2 = tx2 + 40
                    End If

                    ' Grids of one or two entries move down 10 pixels to sit in the middle of the
                    ' area.
                    If tCou5 <= 1 And simpleUp.Counter <= 1 Then
                        ty2 = ty2 + 10
                    End If

                    eventNr = -1
                    ' Data1 holds the detail type. Type 1 looks up the picture by the key as the
                    ' third argument, type 2 by the item number in Data2, and type 3 by the key as
                    ' the second argument.
                    If simpleUp.Data1(tCou5) = 1 Then eventNr = game.EventRelatedObj.GetEventPicSlotFor(-1, "", simpleUp.Id(tCou5))
                    If simpleUp.Data1(tCou5) = 2 Then eventNr = game.EventRelatedObj.GetEventPicSlotFor(Val(simpleUp.Data2(tCou5)), "", "")
                    If simpleUp.Data1(tCou5) = 3 Then eventNr = game.EventRelatedObj.GetEventPicSlotFor(-1, simpleUp.Id(tCou5), "")

                    text = simpleUp.Id(tCou5)
                    ' Population and worker point amounts are stored in hundreds and multiplied by
                    ' 100 for the tooltip: need 3 shows as 300.
                    If text.ToLower = "poppoints" Then
                        text = "Population Points"
                        tc = tc * 100
                        tc2 = tc2 * 100
                        tc3 = tc3 * 100
                    End If
                    If text.ToLower = "workerpoints" Then
                        text = "Worker Points"
                        tc = tc * 100
                        tc2 = tc2 * 100
                        tc3 = tc3 * 100
                    End If

                    ' The tooltip region is 60 by 20 pixels, starting 3 pixels above the slot.
                    ' When a picture is drawn, the number moves 30 pixels right.
                    tStr = "Needed " & tc.ToString & " " & text & " and used " & tc2.ToString & " " & text & " of the " & tc3.ToString & " allotted to the Asset at start of turn."
                    tWindow.AddMouse(New Rectangle(tx2, ty2 - 3, 60, 20), text, tStr, -1, -1)

                    If eventNr > -1 Then
                        'Draw pic
                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.EventPicNr(eventNr), 0), tx2, ty2)
                        tx2 = tx2 + 30
                    End If

                    ' Used amounts of 1000 or more are shortened: 1500 shows as 1.5K.
                    If tc2 >= 1000 Then
                        text = Math.Round(tc2 / 1000, 1).ToString & "K"
                    Else
                        text = tc2.ToString
                    End If
                    DrawMod.DrawTextColouredConsole(g, text, game.BradatroFont7, tx2, ty2, bCol2)

                End If

            Next

        End If
        ' Up to six outputs are drawn in two columns. Four or more use three rows at y + 121, 137
        ' and 155. Fewer use two rows at 130 and 150.
        If simpleProduced.Counter > -1 Then
            ty = tInt
            For tCou6 = 0 To simpleProduced.Counter

                If tCou6 <= 5 Then
                    id = simpleProduced.Id(tCou6)
                    If id.Length > 17 Then id = Left(id, 17)
                    tc = simpleProduced.Weight(tCou6)
                    tStr = tc.ToString
                    tx2 = tx + 20

                    If tCou6 = 1 Or tCou6 = 3 Or tCou6 = 5 Then
                        tx2 = tx + 80
                    End If

                    If simpleProduced.Counter >= 4 Then

                        ty2 = ty + 121

                        If tCou6 = 2 Or tCou6 = 3 Then
                            ty2 = ty + 137
                        End If
                        If tCou6 = 4 Or tCou6 = 5 Then
                            ty2 = ty + 155
                        End If

                    Else
                        ty2 = ty + 130

                        If tCou6 = 2 Or tCou6 = 3 Then
                            ty2 = ty + 150
                        End If
                    End If

                    If tCou6 = 0 And simpleProduced.Counter = 0 Then
                        tx2 = tx2 + 40
                    End If
                    If tCou6 = 2 And simpleProduced.Counter = 2 Then
                        tx2 = tx2 + 40
                    End If
                    If tCou6 = 4 And simpleProduced.Counter = 4 Then
                        tx2 = tx2 + 40
                    End If

                    If tCou6 <= 1 And simpleProduced.Counter <= 1 Then
                        ty2 = ty2 + 10
                    End If
                    ' A perk output with one or two entries moves 5 pixels further down than the
                    ' general 10-pixel shift.
                    If tCou6 <= 1 And simpleProduced.Counter <= 1 And hexPerkId > 0 Then
                        ty2 = ty2 + 5
                    End If

                    eventNr = -1

                    bCol2 = game.seColGray

                    If simpleProduced.Data1(tCou6) = 1 Then eventNr = game.EventRelatedObj.GetEventPicSlotFor(-1, "", simpleProduced.Id(tCou6))
                    If simpleProduced.Data1(tCou6) = 2 Then eventNr = game.EventRelatedObj.GetEventPicSlotFor(Val(simpleProduced.Data2(tCou6)), "", "")
                    If simpleProduced.Data1(tCou6) = 3 Then eventNr = game.EventRelatedObj.GetEventPicSlotFor(-1, simpleProduced.Id(tCou6), "")

                    ' Detail types 5 and 6 look up the picture by key, the same way as type 3.
                    If simpleProduced.Data1(tCou6) = 5 Then eventNr = game.EventRelatedObj.GetEventPicSlotFor(-1, simpleProduced.Id(tCou6), "")
                    If simpleProduced.Data1(tCou6) = 6 Then eventNr = game.EventRelatedObj.GetEventPicSlotFor(-1, simpleProduced.Id(tCou6), "")

                    ' Keys "pop" and "worker", and entries whose Data2 is 9 or 12, are multiplied
                    ' by 100 for display.
                    If simpleProduced.Id(tCou6).ToLower = "pop" Then
                        tc = tc * 100
                    End If
                    If simpleProduced.Id(tCou6).ToLower = "worker" Then
                        tc = tc * 100
                    End If

                    If simpleProduced.Data2(tCou6) = 9 Or simpleProduced.Data2(tCou6) = 12 Then
                        tc = tc * 100
                    End If

                    ' A construction output is drawn only when it is the only output. It shows
                    ' turns of work done and turns left, in place of a number.
                    If simpleProduced.Id(tCou6).ToLower = "construction" Then

                        'active assets show how fast they finish a construction
                        If simpleProduced.Counter = 0 Then

                            If usePreviewMode = True Then
                                DrawMod.DrawTextColouredConsoleCenter(g, "Under Construction", game.BradatroFont7, tx + 80, ty2 + 8, game.seColBlue)

                            Else

                                text = simpleProduced.Id(tCou6)

                                ' Remaining work is column 7 times 100 minus column 12, in
                                ' hundredths of a turn: 3 and 150 give 150, shown as 1.5 turns.
                                tValue = CInt(Val(game.Data.StringListObj(slotAssets).Data(assetRow, 7))) * 100 - CInt(Val(game.Data.StringListObj(slotAssets).Data(assetRow, 12)))

                                turnsStr = CSng(Math.Round(tValue / 100, 1)).ToString

                                ' While the asset still needs work, a remainder that rounds to 0
                                ' is shown as 0.1 so that an unfinished asset never reads as done.
                                If turnsStr = "0" And assetNeed > 0 Then turnsStr = "0.1"

                                tStr = "Did " & Math.Round(tc / 100, 2).ToString & " turn of construction at start of turn." & vbCrLf & "Still to do: " & turnsStr & " turns."
                                tWindow.AddMouse(New Rectangle(tx2, ty2 - 11, 60, 40), text, tStr, -1, -1)

                                If eventNr > -1 Then
                                    'Draw pic
                                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.EventPicNr(eventNr), 0), tx2, ty2)
                                    tx2 = tx2 + 30
                                End If
                                DrawMod.DrawTextColouredConsoleCenter(g, Math.Round(tc / 100, 2).ToString & "t", game.BradatroFont7, tx + 80, ty2 - 8, bCol2)
                                ' Only a zero remainder on an asset with no outstanding need shows
                                ' "(constr finished)".
                                If turnsStr = "0" And assetNeed < 1 Then
                                    DrawMod.DrawTextColouredConsoleCenter(g, "(constr finished)", game.BradatroFont7, tx + 80, ty2 + 8, game.seColBlue)
                                Else
                                    DrawMod.DrawTextColouredConsoleCenter(g, "(" & turnsStr & "t left)", game.BradatroFont7, tx + 80, ty2 + 8, game.seColBlue)
                                End If

                            End If

                        End If

                    Else
                        'String Replacement
                        text = simpleProduced.Id(tCou6)

                        ' Output keys are translated through the key replacement list, matching
                        ' column 0 and taking the display text from column 1, when that list was
                        ' found.
                        If slotKeyReplace > -1 Then
                            replaceRow = game.Data.StringListObj(slotKeyReplace).FindRow(0, text)

                            If replaceRow > -1 Then
                                text = game.Data.StringListObj(slotKeyReplace).Data(replaceRow, 1)
                            End If
                        End If

                        tStr = "Produced " & tc.ToString & " " & text & " at start of turn."
                        tWindow.AddMouse(New Rectangle(tx2, ty2 - 3, 60, 20), text, tStr, -1, -1)

                        If eventNr > -1 Then
                            'Draw pic
                            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.EventPicNr(eventNr), 0), tx2, ty2)
                            tx2 = tx2 + 30
                        End If
                        DrawMod.DrawTextColouredConsole(g, tc.ToString, game.BradatroFont7, tx2, ty2, bCol2)

                    End If

                End If

            Next

            ' For asset types whose column 4 is 5, the asset row is found by asset id in column 9.
            ' The Logistical value of the location on its hex is scaled by the row's column 11
            ' percent: 200 at 50 gives 100.
            tType = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, assetType, 4))
            If tType = 5 Then
                'Extension Hub
                tc2 = Val(game.Data.StringListObj(slotAssets).GetData(9, assetId, 3))
                tc3 = Val(game.Data.StringListObj(slotAssets).GetData(9, assetId, 4))

                tc4 = Val(game.Data.StringListObj(slotAssets).GetData(9, assetId, 11))

                hubLoc = game.Data.MapObj(0).HexObj(tc2, tc3).Location
                tc = game.Data.LocTypeObj(game.Data.LocObj(hubLoc).Type).Logistical * tc4 / 100

                If tc > 0 Then
                    id = "Log. Extension"
                    tStr = tc.ToString
                End If

            End If

        Else
            ' Without outputs, an asset under construction that has inputs, or that is not a perk
            ' or free folk code, still gets a turns-left or preview line at y + 121.
            If assetNeed > 0 And assetRow < 9000000 And (simpleProduced.Counter > -1 Or simpleUp.Counter > -1) Then
                ty2 = ty + 121

                tValue = CInt(Val(game.Data.StringListObj(slotAssets).Data(assetRow, 7))) * 100 - CInt(Val(game.Data.StringListObj(slotAssets).Data(assetRow, 12)))

                turnsStr = CSng(Math.Round(tValue / 100, 1)).ToString

                If turnsStr = "0" And assetNeed < 1 Then
                    DrawMod.DrawTextColouredConsoleCenter(g, "(constr finished)", game.BradatroFont7, tx + 80, ty2 + 8, game.seColBlue)
                Else
                    If usePreviewMode = True Then
                        DrawMod.DrawTextColouredConsoleCenter(g, "Under Construction", game.BradatroFont7, tx + 80, ty2 + 8, game.seColBlue)
                    Else
                        DrawMod.DrawTextColouredConsoleCenter(g, "(" & turnsStr & "t left)", game.BradatroFont7, tx + 80, ty2 + 8, game.seColBlue)
                    End If
                End If
            End If
        End If

        ' An asset row with no detail entries at all and a need value of 1 gets a larger two-line
        ' construction notice lower on the card.
        If assetRow < 9000000 AndAlso (simpleProduced.Counter = -1 And simpleUp.Counter = -1 And assetNeed = 1) Then
            'No Details...
            tx2 = tx + 20
            ty2 = ty + 134

            tValue = CInt(Val(game.Data.StringListObj(slotAssets).Data(assetRow, 7))) * 100 - CInt(Val(game.Data.StringListObj(slotAssets).Data(assetRow, 12)))

            turnsStr = CSng(Math.Round(tValue / 100, 1)).ToString

            If turnsStr = "0" And assetNeed > 0 Then
                turnsStr = "0.1"
            End If

            tStr = "Under Construction. Still to do: " & turnsStr & " turns."

            tWindow.AddMouse(New Rectangle(tx2, ty2 - 11, 60, 40), text, tStr, -1, -1)

            DrawMod.DrawTextColouredConsoleCenter(g, "Under Construction", game.BradatroFont7, tx + 80, ty2, game.seColBlue)
            DrawMod.DrawTextColouredConsoleCenter(g, turnsStr & "t left", game.BradatroFont7, tx + 80, ty2 + 16, game.seColBlue)
        End If

        ' The feat badge tooltip carries tag 122 with the leader id, so that clicks on the badge
        ' identify the leader.
        If leaderId > 0 Then
            tWindow.AddMouse(New Rectangle(tx - 2, ty - 3, 31, 41), featName, featDesc, 122, leaderId)
        End If

        ' Every card registers a full-size region tagged 121 with the asset id. Only the closing
        ' hint differs: the current asset offers more information, and any other card offers
        ' selection.
        If curAssetId = assetId Then
            If assetType > 0 Then
                tWindow.AddMouse(New Rectangle(tx, ty, 156, 208), assetTypeName, infoText & vbCrLf & "Click to for more information on this Asset Type.", 121, assetId)
            ElseIf hexPerkId > 0 Then
                tWindow.AddMouse(New Rectangle(tx, ty, 156, 208), assetTypeName, infoText & vbCrLf & "Click to for more information on this Hex Perk.", 121, assetId)
            ElseIf freeFolk > 0 Then
                tWindow.AddMouse(New Rectangle(tx, ty, 156, 208), assetTypeName, infoText & vbCrLf & "Click to for more information on this Free Folk settlement.", 121, assetId)
            Else
                tWindow.AddMouse(New Rectangle(tx, ty, 156, 208), assetTypeName, infoText & vbCrLf & "Click to for more information on this Asset Type.", 121, assetId)
            End If

        Else
            tWindow.AddMouse(New Rectangle(tx, ty, 156, 208), assetTypeName, infoText & vbCrLf & "Click to select.", 121, assetId)
        End If

    End Sub

#End Region

End Class
