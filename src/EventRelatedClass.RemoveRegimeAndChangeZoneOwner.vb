' Handles what changes when a zone gets a new owner. The caller builds a HelperEconomyData and
' passes it to DoZoneEconomy_ChangeZoneOwner, which updates the hex map, several string lists and
' that helper's own economy fields in place. When the conqueror is a minor regime linked to the
' current regime, it first founds a new AI regime and spreads it over connected hexes. When the
' old owner is a minor regime left with no zones, Helper_RemoveRegime deletes it and returns the
' new owner's index shifted for the removal, so later lookups must use that returned number.
' Helper_RemoveCharacter deletes one character row by id.
Partial Public Class EventRelatedClass
    'Class holds event related functions

    Public Sub DoRegimeUpdatesBeforeZoneEconomy(ByVal dataLib As String)
        ' Only the helper's regtype is read here, so building it is just the way to learn the
        ' regime type for this data library.
        Dim hed As HelperEconomyData = New HelperEconomyData(game, dataLib)

        ' A regtype of 1 is the only value that triggers a zone reorder; every other value leaves
        ' the zones untouched.
        If hed.regtype = 1 Then
            'Reorder zones - forces reorder of zones to ensure eventual changes are detected.
            ZoneReOrder(False)

        End If

    End Sub
    Public Sub Helper_RemoveCharacter(ByVal id As Integer)
        'This removes a character.

        Dim slotCharacter As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))

        ' The character row is found by matching column 0 against the id in the list named by
        ' SE_Data entry 196; a negative result is treated as not found.
        Dim pos As Integer = game.Data.StringListObj(slotCharacter).FindRow(0, id)
        If pos > -1 Then
            game.Data.StringListObj(slotCharacter).RemoveRow(pos)
        Else
            ' A missing id only shows a message and does not throw, so callers carry on with the
            ' rest of their work.
            MsgBox("Deletion Error - character does not exist")
        End If

    End Sub
    ''' <summary>
    ''' The regime is removed last, after its characters, pantheons and hexes are cleared. Indices
    ''' above regnr are then moved down by one. For example, regnr 3 and newOwnerNumber 5 return 4,
    ''' while newOwnerNumber 2 returns 2 unchanged.
    ''' </summary>
    Public Function Helper_RemoveRegime(regnr As Integer, newOwnerNumber As Integer) As Integer
        'Note, this function can only be used when zone is not in existence anymore.
        'All zone specifics and updates have been done.
        Dim e1 As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim e As Integer
        ' The regime id, not its index, is what column 5 of the character list holds. The variable
        ' is later reused inside the map loop to hold hex regime indices.
        Dim regId As Integer = game.Data.RegimeObj(regnr).id

        Dim slotCharacter As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim slotPantheons As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 292, 0, 0))

        Dim regID3 As Integer
        'Remove characters from regime
        For e = game.Data.StringListObj(slotCharacter).Length To 0 Step -1
            ' The loop runs backward so that removed rows do not shift rows it has not yet
            ' visited.
            regID3 = Val(game.Data.StringListObj(slotCharacter).Data(e, 5))
            ' The character id from column 0 goes to Helper_RemoveCharacter, which finds the row
            ' again by that id before deleting it.
            If regID3 = regId Then e1 = Val(game.Data.StringListObj(slotCharacter).Data(e, 0)) : Helper_RemoveCharacter(e1)

        Next
        'Remove pantheon
        For e = game.Data.StringListObj(slotPantheons).Length To 0 Step -1
            ' Unlike characters, pantheon rows store the regime index in column 1, so they are
            ' compared with regnr.
            regID3 = Val(game.Data.StringListObj(slotPantheons).Data(e, 1))
            If regID3 = regnr Then game.Data.StringListObj(slotPantheons).RemoveRow(e)

        Next
        'Remove regimeID from locations
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                regId = game.Data.MapObj(0).HexObj(a, b).Regime
                If regId = regnr Then
                    ' If newOwnerNumber is -1, the hexes simply become unowned and the reveal and
                    ' AP steps below are skipped.
                    game.Data.MapObj(0).HexObj(a, b).Regime = newOwnerNumber
                    If newOwnerNumber > -1 Then
                        ' For a human new owner, each handed-over hex is revealed: recon is raised
                        ' to at least 1, the hex is marked as known, and its landscape, sprite and
                        ' regime are stored as last seen so the map shows the current state.
                        If game.Data.RegimeObj(newOwnerNumber).AI = False Then
                            If game.Data.MapObj(0).HexObj(a, b).ReconPts(newOwnerNumber) < 1 Then game.Data.MapObj(0).HexObj(a, b).ReconPts(newOwnerNumber) = 1
                            ' MaxRecon is raised only when it is currently the new owner's turn.
                            If game.Data.Turn = newOwnerNumber Then If game.Data.MapObj(0).HexObj(a, b).MaxRecon < 1 Then game.Data.MapObj(0).HexObj(a, b).MaxRecon = 1
                            game.Data.MapObj(0).HexObj(a, b).KnownByRegime(newOwnerNumber) = 1
                            game.Data.MapObj(0).HexObj(a, b).LastLT(newOwnerNumber) = game.Data.MapObj(0).HexObj(a, b).LandscapeType
                            game.Data.MapObj(0).HexObj(a, b).LastSpr(newOwnerNumber) = game.Data.MapObj(0).HexObj(a, b).SpriteNr
                            game.Data.MapObj(0).HexObj(a, b).LastReg(newOwnerNumber) = game.Data.MapObj(0).HexObj(a, b).Regime
                        End If
                    End If
                    ' The AP penalty is cleared on every handed-over hex, whether the new owner is
                    ' AI or not.
                    If newOwnerNumber > -1 Then game.Data.MapObj(0).HexObj(a, b).APPenalty(newOwnerNumber) = 0

                End If

            Next
        Next

        c = 0
        e = 0
        ' Both comparisons are made before RemoveRegime runs. For example, Turn 4 with regnr 2
        ' becomes 3 afterwards, and Turn 2 stays 2.
        If game.Data.Turn > regnr Then c = -1
        If newOwnerNumber > regnr Then e = -1
        game.Data.RemoveRegime(regnr)
        game.Data.Turn += c
        newOwnerNumber += e

        Return newOwnerNumber
    End Function
    ''' <summary>
    ''' hed is changed in place and newOwnerNumber is a regime index. That index may be replaced by
    ''' a newly founded regime or shifted by a regime removal. All later map, recon and turn checks
    ''' use the latest value.
    ''' </summary>
    Public Sub DoZoneEconomy_ChangeZoneOwner(ByRef hed As HelperEconomyData, ByVal newOwnerNumber As Integer)

        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim e As Integer
        Dim f As Integer
        Dim isMinor As Boolean = False

        'Determine if attacker is a minor regime
        Dim regId As Integer = game.Data.RegimeObj(newOwnerNumber).id
        ' Rows in the regimes list are keyed by regime id in column 0. Column 1 gives the type,
        ' and column 11 gives a linked regime id that is compared with the current regime below.
        Dim regType As Integer = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, regId, 1))
        Dim playerNewRegimeId As Integer = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, regId, 11))

        ' Type 3 is the only value that marks the conqueror as minor.
        If regType = 3 Then isMinor = True

        ' This branch runs only for a minor conqueror whose column 11 link equals
        ' hed.currentRegimeId.
        If isMinor = True And playerNewRegimeId = hed.currentRegimeId Then
            'We are dealing with a minor regime that automatically leaves their homeland to set up their government here.

            Dim playersoldregnr As Integer = playerNewRegimeId


            ' d keeps the linked regime id. Its culture is read from column 2, and d itself is
            ' written into column 11 of the new regime's row.
            d = playersoldregnr

            'make new minor regime
            game.Data.AddRegime(False, True)
            ' The regime just added is taken as the one at RegimeCounter. Its id, e, is the key
            ' for every regimes-list write that follows.
            playersoldregnr = game.Data.RegimeCounter
            e = game.Data.RegimeObj(playersoldregnr).id
            game.Data.RegimeObj(playersoldregnr).Sleep = False
            game.Data.RegimeObj(playersoldregnr).AI = True
            game.Data.RegimeObj(playersoldregnr).DipBlock = True

            'Get data for regime renames
            Dim ra As Integer = playersoldregnr
            ' The culture id rc comes from the linked regime. Culture columns 1 and 5 then supply
            ' the values passed to name generation.
            Dim rc As Integer = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, d, 2))
            Dim rcr As Integer = Val(game.Data.StringListObj(hed.slotCulture).GetData(0, rc, 1))
            Dim cTyp As Integer = Val(game.Data.StringListObj(hed.slotCulture).GetData(0, rc, 5))

            'Get most dominating landscape type - Based on Zone Averagage Landscape
            Dim cWeight As SimpleList = New SimpleList()
            For a = 0 To game.Data.MapObj(0).MapWidth
                For b = 0 To game.Data.MapObj(0).MapHeight
                    If hed.zones.Value(a, b) = hed.zoneId Then
                        c = game.Data.MapObj(0).HexObj(a, b).LandscapeType
                        cWeight.AddWeight(c, 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            Next
            Dim rn1 As SimpleStringList = New SimpleStringList()
            ' Id(0) of the generated list becomes the regime name, and Id(6) to Id(10) are copied
            ' into the matching regime columns.
            rn1 = Helper_GetLinguisticsNameRegime("SE_Linguistic", 33, cTyp, 0, 0, 0, New SimpleList(), rcr)
            Dim newRegimeName As String = rn1.Id(0)
            game.Data.RegimeObj(playersoldregnr).Name = newRegimeName
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 6, rn1.Id(6), True)
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 7, rn1.Id(7), True)
            ' Type 2 is the value that the later old-owner checks test for; it is written again
            ' after RedimStats.
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 1, 2.ToString, True)
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 4, newRegimeName, True)
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 8, rn1.Id(8), True)
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 9, rn1.Id(9), True)
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 10, rn1.Id(10), True)
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 11, d, True)
            'define colours
            game.Data.RegimeObj(playersoldregnr).Red = RandyNumber.Next(100, 255)
            game.Data.RegimeObj(playersoldregnr).Green = RandyNumber.Next(100, 255)
            game.Data.RegimeObj(playersoldregnr).Blue = RandyNumber.Next(100, 255)
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 2, rc, True)

            'get symbol
            Dim innr As Integer = 0 'in case of startup zones, and AI. Later event trigger will only be used.
            ' symID starts at -1 so the pick always runs. innr 0 makes the filter accept every
            ' symbol row.
            Dim symID As Integer = -1
            Dim symSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 327, 0, 0))
            Dim cgd1 As SimpleList = New SimpleList()
            'limit by symboltype

            If symID < 1 Then
                For f = 0 To game.Data.StringListObj(symSlot).Length
                    ' With innr below 1, every symbol row is added with weight 1, so the weighted
                    ' pick is uniform across all symbols.
                    If CInt(Val(game.Data.StringListObj(symSlot).Data(f, 1))) = innr Or innr < 1 Then cgd1.Add(Val(game.Data.StringListObj(symSlot).Data(f, 0)), 1, 0, 0, 0, 0, 0, True, False)
                Next
                If cgd1.Counter = -1 Then MsgBox("Error: No symbols!!")
                symID = cgd1.GetRandomIdbasedOnWeight()
            End If

            'set flags
            game.Data.RegimeObj(playersoldregnr).ReplaceBannerSprite("shadow/regime_banners/full.png")
            game.Data.RegimeObj(playersoldregnr).ReplaceRoundelSprite("shadow/regime_roundels/full.png")
            ' Draws of 0–24, 25–49 and 50–74 choose partial overlay 1, 2 or 3; for example, 60
            ' gives partial3. Higher draws leave the second banner and roundel unchanged.
            a = RandyNumber.Next(0, 100)
            If a < 25 Then
                game.Data.RegimeObj(playersoldregnr).ReplaceBannerSprite2("shadow/regime_banners/partial1.png")
                game.Data.RegimeObj(playersoldregnr).ReplaceRoundelSprite2("shadow/regime_roundels/partial1.png")
            ElseIf a < 50 Then
                game.Data.RegimeObj(playersoldregnr).ReplaceBannerSprite2("shadow/regime_banners/partial2.png")
                game.Data.RegimeObj(playersoldregnr).ReplaceRoundelSprite2("shadow/regime_roundels/partial2.png")
            ElseIf a < 75 Then
                game.Data.RegimeObj(playersoldregnr).ReplaceBannerSprite2("shadow/regime_banners/partial3.png")
                game.Data.RegimeObj(playersoldregnr).ReplaceRoundelSprite2("shadow/regime_roundels/partial3.png")
            End If
            ' newRegimeName is reused here to hold the symbol's file name from column 2 of the
            ' chosen symbol row. That file name serves both the symbol sprite and the second HQ
            ' sprite.
            newRegimeName = game.Data.StringListObj(symSlot).GetData(0, symID, 2)
            game.Data.RegimeObj(playersoldregnr).ReplaceSymbolSprite("shadow/regime_symbols/" & newRegimeName)
            game.Data.RegimeObj(playersoldregnr).ReplaceHQSprite("shadow/regime_flags/full.png")
            game.Data.RegimeObj(playersoldregnr).ReplaceHQSprite2("shadow/regime_flags/" & newRegimeName)
            ' The chosen symbol id is stored in column 5 of the new regime's row.
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 5, symID, True)

            game.HandyFunctionsObj.RedimStats()
            game.Data.StringListObj(hed.slotRegimes).SetData(0, e, 1, 2, True)

            'Add Log
            Dim txt1 As String = "The " & game.Data.RegimeObj(newOwnerNumber).Name & " conquered " & hed.zoneName &
                " and have founded a new Minor Regime: '" & game.Data.RegimeObj(playersoldregnr).Name & "'."
            ' The report is filed under the new regime's id and also carries the original regime
            ' id.
            Helper_AddDetailedReport(DetailType.ForeignAffairs, game.Data.RegimeObj(playersoldregnr).id, txt1, hed.origRegimeId, 1002)

            'Conquer all indirectly interlinked zones of zones of new regime and old regime
            'Create AI Matrix
            If IsNothing(game.DC2AIObj) Then game.DC2AIObj = New DC2AIClass(game)
            ' In the loop below, matrix2 marks every hex owned by the conqueror, and matrix1 marks
            ' only the conqueror's hexes inside this zone. Unowned hexes are left as they are in
            ' both.
            Dim matrix1 As AIMatrix = New AIMatrix(game.DC2AIObj)
            Dim matrix2 As AIMatrix = New AIMatrix(game.DC2AIObj)
            Dim regID2 As Integer

            For a = 0 To game.Data.MapObj(0).MapWidth
                For b = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(a, b).Regime > -1 Then
                        matrix1.Value(a, b) = 0
                        matrix2.Value(a, b) = 0
                        regID2 = game.Data.RegimeObj(game.Data.MapObj(0).HexObj(a, b).Regime).id
                        If regID2 = regId Then
                            matrix2.Value(a, b) = 1
                        End If

                        If hed.zones.Value(a, b) = hed.zoneId Then
                            If game.Data.MapObj(0).HexObj(a, b).Regime > -1 Then
                                If regID2 = regId Then
                                    matrix1.Value(a, b) = 1
                                End If
                            End If
                        End If
                    End If

                Next
            Next

            ' The neighbour setup runs before the expansion call that follows.
            game.DC2AIObj.SetTempHexNeighbours()

            ' After expansion, the loop below treats every owned hex holding 1 in matrix1 as
            ' belonging to the new regime.
            matrix1.ExpandAllNonZeroValuesForAnyRegime(99, matrix2)
            'add remaining in matrix1
            newOwnerNumber = playersoldregnr
            ' From here on, regId is the new regime's id, so the test below also catches hexes
            ' that were just reassigned.
            regId = game.Data.RegimeObj(playersoldregnr).id
            For a = 0 To game.Data.MapObj(0).MapWidth
                For b = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(a, b).Regime > -1 Then
                        If matrix1.Value(a, b) = 1 Then
                            game.Data.MapObj(0).HexObj(a, b).Regime = playersoldregnr

                        End If

                        regID2 = game.Data.RegimeObj(game.Data.MapObj(0).HexObj(a, b).Regime).id
                        If regID2 = regId Then
                            ' Each matching hex and every unit in it, from 0 to UnitCounter, gets
                            ' the regime at RegimeCounter.
                            game.Data.MapObj(0).HexObj(a, b).Regime = game.Data.RegimeCounter
                            For e = 0 To game.Data.MapObj(0).HexObj(a, b).UnitCounter
                                c = game.Data.MapObj(0).HexObj(a, b).UnitList(e)
                                game.Data.UnitObj(c).Regime = game.Data.RegimeCounter
                            Next

                        End If
                    End If

                Next
            Next
            ' The relation between the new regime and the original owner is set to 1 in both
            ' directions.
            game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(hed.origRegimeNr) = 1
            game.Data.RegimeObj(hed.origRegimeNr).RegimeRel(game.Data.RegimeCounter) = 1
        End If


        'Checker:  Is zone owner zoneleader?
        Dim ldrId As Integer = Val(game.Data.StringListObj(hed.slotCharacter).GetData2(6, 10, 7, hed.zoneId, 0))
        ' A positive id means a matching leader was found. He is logged, and his columns 6 and 7
        ' are set to 1 and 0, which the log text describes as a return to the capital.
        If ldrId > 0 Then
            AddLeaderLog(ldrId, "Lost his Zone '" & Helper_GetCharacterJobTitle(ldrId, False, True) & "' to enemy conquest. Returned to Capital.")
            game.Data.StringListObj(hed.slotCharacter).SetData(0, ldrId, 6, 1, False)
            game.Data.StringListObj(hed.slotCharacter).SetData(0, ldrId, 7, 0, False)
        End If

        'Check for destroy capitals effect
        regType = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, hed.origRegimeId, 1))
        ' An old owner of type 2 resets loyalty and happiness to 60–80 and worker happiness to
        ' 40–60. These are then inverted below, so loyalty 70 ends up as 30.
        If regType = 2 Then
            'set population to loyal / hapiness player.
            'Also other zones can be annexed by the minor regime he fled.
            hed.popLoyalty = RandyNumber.Next(60, 80)
            hed.popHapiness = RandyNumber.Next(60, 80)
            hed.workerHapiness = RandyNumber.Next(40, 60)

        End If

        'Checker: Does this zone have any other zone in regime, which now does not and is near the new regimes zones
        Dim slotzone As SimpleList = New SimpleList()
        regType = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, hed.origRegimeId, 1))
        Dim isM1 As Integer
        Dim rid As Integer
        Dim z As Integer
        If regType = 2 Then
            'for minor regimes only - check if they have other zones, which can be annexed by the new regime

            Dim originalRegimeId As Integer = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, hed.origRegimeId, 2))
            ' Population and the no-diplomacy flag are read from culture keys, using the culture
            ' id in column 2 of the old owner's row.
            Dim pop As Integer = Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, originalRegimeId, 1, "zeroPop", 2)) 'pop of culture
            Dim nodip As Integer = Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, originalRegimeId, 1, "nodip", 2)) 'culture nodiplomacy

            For e = 0 To game.Data.StringListObj(hed.slotZones).Length
                z = Val(game.Data.StringListObj(hed.slotZones).Data(e, 0))
                ' Only other zones held by the old owner in column 8 and having a positive column
                ' 6 are collected.
                If z <> hed.zoneId Then
                    isM1 = Val(game.Data.StringListObj(hed.slotZones).Data(e, 6))
                    rid = Val(game.Data.StringListObj(hed.slotZones).Data(e, 8))
                    If rid = hed.origRegimeId And isM1 > 0 Then slotzone.Add(z, 1, 0, 0, 0, 0, 0, True, False)
                End If
            Next
            'Remove minor regime if there is no more zone and both pop and nodip is 0
            If pop < 1 And nodip < 1 And slotzone.Counter <= -1 And hed.currentRegimeNr > -1 Then newOwnerNumber = Helper_RemoveRegime(hed.currentRegimeNr, newOwnerNumber)
        End If

        'make sure recon and other values are updated
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                If hed.zones.Value(a, b) = hed.zoneId Then

                    If game.Data.MapObj(0).HexObj(a, b).Regime = newOwnerNumber Then
                        game.Data.MapObj(0).HexObj(a, b).ReconPts(newOwnerNumber) = 1
                        game.Data.MapObj(0).HexObj(a, b).KnownByRegime(newOwnerNumber) = 1

                    End If

                End If
            Next
        Next

        'Remove army stuff and fortifications in case of conquest
        For c = game.Data.StringListObj(hed.slotAssets).Length To 0 Step -1
            ' Asset columns are read as follows: 0 is the zone id, 1 is the asset type, and 7 is
            ' the value tested next. The loop runs backward so removals do not skip rows.
            a = Val(game.Data.StringListObj(hed.slotAssets).Data(c, 0))
            d = Val(game.Data.StringListObj(hed.slotAssets).Data(c, 1))
            e = Val(game.Data.StringListObj(hed.slotAssets).Data(c, 7))

            If hed.zoneId = a Then
                ' An asset is removed if column 7 is positive, or otherwise if column 4 of its
                ' type row equals 5.
                If e > 0 Then
                    game.Data.StringListObj(hed.slotAssets).RemoveRow(c)
                Else
                    regId = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, d, 4))
                    If regId = 5 Then
                        game.Data.StringListObj(hed.slotAssets).RemoveRow(c)

                    End If
                End If

            End If
        Next

        ' From this point on, hed describes the new owner. An owner of -1 leaves currentRegimeId
        ' as it was.
        hed.currentRegimeNr = newOwnerNumber
        If hed.currentRegimeNr > -1 Then
            ' The id comes from newOwnerNumber, not from the regime whose turn it is.
            hed.currentRegimeId = game.Data.RegimeObj(hed.currentRegimeNr).id
        Else
            hed.currentRegimeNr = -1
        End If

        hed.rebelManpower = 0
        'Check if new regime is player regime
        Dim regtype2 As Integer = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, hed.currentRegimeId, 1))

        ' Only a type 1 new owner with a location in this zone gets a new HQ. It is taken from
        ' another owned zone's location that has an HQ, and zones next to this one are weighted
        ' 10000 against 1 for all others.
        If regtype2 = 1 And hed.locId > 0 Then
            'player
            'Also, if the location had the previous HQ, give the new.
            Dim lid As Integer
            Dim zono As SimpleList
            zono = helper_GetZoneNeighbourSlots(hed.zoneNr) 'All connected zones
            slotzone = New SimpleList()

            For e = 0 To game.Data.StringListObj(hed.slotZones).Length
                z = Val(game.Data.StringListObj(hed.slotZones).Data(e, 0))
                lid = Val(game.Data.StringListObj(hed.slotZones).Data(e, 6))
                rid = Val(game.Data.StringListObj(hed.slotZones).Data(e, 8))
                If rid = hed.currentRegimeId And lid > 0 Then
                    a = game.HandyFunctionsObj.GetLocationByID(lid)
                    If a > -1 Then
                        If z <> hed.zoneId And game.Data.LocObj(a).HQ > -1 Then
                            If zono.FindNr(z, -1, -1, -1, -1, -1) > -1 Then
                                slotzone.Add(game.Data.LocObj(a).HQ, 10000, 0, 0, 0, 0, 0, True, False)
                            Else
                                slotzone.Add(game.Data.LocObj(a).HQ, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next
            ' After the reverse sort, Id(0) is the heaviest HQ, so a neighbouring zone's HQ wins
            ' whenever one exists.
            If slotzone.Counter > -1 Then
                slotzone.ReverseSort()
                lid = slotzone.Id(0)
                game.Data.LocObj(hed.locNr).HQ = lid
            End If

        End If

        'Unrest
        d = hed.unrest
        ' The unrest gain is random between half of loyalty and loyalty itself; for loyalty 70
        ' that is 35 to 70. Unrest is capped at 100, and c records the gain that remains after the
        ' cap.
        a = localRA.Next(hed.popLoyalty / 2, hed.popLoyalty + 1)
        hed.unrest += a
        If hed.unrest > 100 Then hed.unrest = 100
        c = hed.unrest - d
        If c > 0 And game.Data.Turn = newOwnerNumber Then Helper_ZoneLog(hed.zoneId, "Unrest +" & c.ToString & " points due to the chaos involved with zone being conquered. ", LogType.PrivateEconomy, -1, 1)
        'Loyalty
        d = hed.popLoyalty
        ' Loyalty is inverted and clamped to 0–100. For example, 70 becomes 30, giving c = -40,
        ' which is logged as a decrease.
        a = 100 - d
        If a < 0 Then a = 0
        If a > 100 Then a = 100
        hed.popLoyalty = a

        c = hed.popLoyalty - d
        If c > 0 And game.Data.Turn = newOwnerNumber Then Helper_ZoneLog(hed.zoneId, "Loyalty increased with " & c.ToString & " points due to population welcoming new rulers. ", LogType.PrivateEconomy, -1, 1)
        If c < 0 And game.Data.Turn = newOwnerNumber Then Helper_ZoneLog(hed.zoneId, "Loyalty decreased with " & c.ToString & " points due to population loyalty to previous rulers. ", LogType.PrivateEconomy, -1, 1)
        'Happiness
        d = hed.popHapiness
        ' Happiness is inverted and then capped at the new loyalty. For example, old happiness 20
        ' becomes 80, but with loyalty 30 it ends at 30, and worker happiness copies it.
        a = 100 - d
        If a < 0 Then a = 0
        If a > 100 Then a = 100
        If a > hed.popLoyalty Then a = hed.popLoyalty
        hed.popHapiness = a
        hed.workerHapiness = a
        c = hed.popHapiness - d
        If c > 0 And game.Data.Turn = newOwnerNumber Then Helper_ZoneLog(hed.zoneId, "Hapiness increased with " & c.ToString & " due to population seeing possible short term advantages. ", LogType.PrivateEconomy, -1, 1)
        If c < 0 And game.Data.Turn = newOwnerNumber Then Helper_ZoneLog(hed.zoneId, "Hapiness decreased with " & c.ToString & " due to population dreading what will become of them with the new rulers. ", LogType.PrivateEconomy, -1, 1)
        'redistribute workers
        If game.Data.RegimeObj(hed.reg).AI = False Then
            d = hed.worker
            ' For 10 workers at 50 happiness: CInt(3.3) + CInt(3.3) gives 6. The 4 lost workers
            ' move to pop, and the log shows them as "400".
            a = CInt(hed.worker * 0.66 * hed.popHapiness / 100) + CInt(hed.worker * 0.33)
            hed.worker = a
            c = hed.worker - d
            hed.pop += Math.Abs(c)
            If c < 0 And game.Data.Turn = newOwnerNumber Then Helper_ZoneLog(hed.zoneId, Math.Abs(c).ToString & "00 workers quit or dissapeared into the general population. ", LogType.PrivateEconomy, -1, 1)
        End If

        ' Population points, private food and credits are all recomputed from the updated pop.
        hed.popPoints = hed.pop
        hed.privateFood = hed.pop
        hed.popCredits = CInt(hed.pop / 2)
        ' Militancy is scaled by happiness/200, and militia values by the new militancy/200. For
        ' example, militancy 80 at happiness 50 becomes 20, and manpower 100 then becomes 10.
        hed.militancy = CInt(hed.militancy * hed.popHapiness / 200)
        hed.militiaManpower = CInt(hed.militancy * hed.militiaManpower / 200)
        hed.militiaEquipment = CInt(hed.militancy * hed.militiaEquipment / 200)
        hed.occupationMode = 1 'unincorporated as no military can maintain the zone.
        Helper_ZoneLog(hed.zoneId, "Zone is now Unincorporated.", LogType.PrivateEconomy, -1, 1)

        'check if zes at zero or 999
        If hed.zoneCultureId < 1 Or hed.zoneCultureId >= 999 Then hed.zoneCultureId = hed.regCulture : hed.cas = 100
        'Change zone C.A.S. when conquered by different culture
        If hed.regCulture <> hed.zoneCultureId Then
            ' A culture different from the regime's gives C.A.S. 0; a matching culture gives 100.
            hed.cas = 0
        Else
            hed.cas = 100
        End If

        ' Column 8 of the zone row is rewritten only when the owner index has actually changed.
        If hed.currentRegimeNr <> hed.origRegimeNr Then
            game.Data.StringListObj(hed.slotZones).SetData(0, hed.zoneId, 8, hed.currentRegimeId, False)
        End If

        'Clear regime interest
        Dim rlId As Integer
        Dim rlKey As String
        ' In the list from SE_Data entry 287, the rows for this zone are deleted backward and then
        ' rebuilt from this zone's key rows (key in column 1, value in column 2).
        a = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 287, 0, 0))
        For e = game.Data.StringListObj(a).Length To 0 Step -1
            If CInt(Val(game.Data.StringListObj(a).Data(e, 0))) = hed.zoneId Then
                game.Data.StringListObj(a).RemoveRow(e)
            End If
        Next
        For e = 0 To game.Data.StringListObj(hed.slotZoneKeys).Length
            b = Val(game.Data.StringListObj(hed.slotZoneKeys).Data(e, 0))
            If b = hed.zoneId Then
                rlKey = game.Data.StringListObj(hed.slotZoneKeys).Data(e, 1)
                rlId = Val(game.Data.StringListObj(hed.slotZoneKeys).Data(e, 2))
                game.Data.StringListObj(a).AddRowWithData(b.ToString, rlKey, rlId.ToString)
            End If
        Next

        'Orders
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 1, 0, True)
        ' Together with the line above and those below, columns 1 through 11 of the zone's orders
        ' row are all reset to 0.
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 2, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 3, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 4, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 5, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 6, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 7, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 8, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 9, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 10, 0, True)
        game.Data.StringListObj(hed.slotZoneOrders).SetData(0, hed.zoneId, 11, 0, True)


        'POLITICS
        If game.EventRelatedObj.Helper_PolticsEnabled() Then

            Dim b1, b2, b3 As Integer
            ' regnr here holds the original regime's id, not its index. Column 12 of its row is
            ' matched against zone column 6 to find the capital zone.
            Dim regnr As Integer = hed.origRegimeId
            Dim capreg2 As Integer = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, regnr, 12))
            Dim capzone As Integer = Val(game.Data.StringListObj(hed.slotZones).GetData(6, capreg2, 0))

            'capzone variables
            Dim slotA As SimpleList
            regType = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, regnr, 1))

            ' Only an old owner of type 1 loses virtus.
            If regType = 1 Then
                'Find highest zone for regime and remove a random part of its virtus if lost
                slotA = New SimpleList()

                ' slotA holds the lost zone plus every zone with column 8 equal to the old owner,
                ' each weighted by pop plus worker.
                For e = 0 To game.Data.StringListObj(hed.slotZones).Length
                    a = Val(game.Data.StringListObj(hed.slotZones).Data(e, 0))
                    b = Val(game.Data.StringListObj(hed.slotZones).Data(e, 8)) 'player nr
                    If a = hed.zoneId Or b = regnr Then

                        b1 = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, a, 1, "pop", 2)) 'pop
                        b2 = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, a, 1, "worker", 2)) 'worker
                        slotA.Add(a, b1 + b2, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                If slotA.Counter > -1 Then
                    ' After the descending sort, b3 is the weight at the middle position. b2 is
                    ' then reused to hold the lost zone's weight.
                    slotA.ReverseSortHighSpeed(False) 'first
                    b2 = CInt(Math.Floor(slotA.Counter / 2))
                    b3 = slotA.Weight(b2)

                    b2 = slotA.FindWeight(hed.zoneId, -1, -1, -1, -1, -1)

                    b1 = Helper_RollDice(6, 5)

                    ' The roll shrinks only for a zone lighter than the middle one. For example,
                    ' roll 20 with weights 50 and 100 gives ceil(20 × 0.5) = 10.
                    If b3 > b2 Then
                        'Scale the roll by the ratio of the lost zone's weight to the middle weight.
                        b1 = CInt(Math.Ceiling(CDbl(b1) * (CDbl(b2) / CDbl(b3))))

                    End If

                    ' A second roll sets a floor of CInt(z/2) for b1. Because CInt uses banker's
                    ' rounding, z = 5 gives a floor of 2.
                    z = Helper_RollDice(6, 1)

                    'Hard Split
                    If b1 < CInt(z / 2) Then b1 = CInt(z / 2)

                    'The *10 is the conversion to xx,y Vp, ie from '20' to '2'.
                    b1 *= 10
                    'In the case of lost zone being regime capital, make the penalty double.
                    If capzone = hed.zoneId Then b1 *= 2

                    'Adjust for Automatic AI
                    z = game.HandyFunctionsObj.GetRegimeByID(regnr)
                    ' For an AI old owner, the setting in row 42, column 2 of SE_Data entry 156
                    ' divides the penalty by 2, 3.5 or 5. For example, 200 at setting 20 becomes
                    ' ceil(57.1) = 58.
                    If z > -1 Then
                        If game.Data.RegimeObj(z).AI = True Then
                            'adjust virtus penalty for AI Automation.
                            Dim IsSt As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
                            Dim pm As Integer = Val(game.Data.StringListObj(IsSt).GetData(0, 42, 2))
                            If pm <> 0 Then
                                If pm = 10 Then 'lower
                                    b1 = CInt(Math.Ceiling(b1 / 2))
                                ElseIf pm = 20 Then 'high
                                    b1 = CInt(Math.Ceiling(b1 / 3.5))
                                ElseIf pm >= 30 Then 'highest
                                    b1 = CInt(Math.Ceiling(b1 / 5))
                                End If
                            End If
                        End If
                    End If

                    ' Virtus never drops below 0 and is saved under the old owner's "virtus" key.
                    hed.virtus -= b1
                    If 0 > hed.virtus Then hed.virtus = 0
                    game.Data.StringListObj(hed.slotRegimeKeys).SetData2(0, regnr, 1, "virtus", 2, hed.virtus, False)

                    ' The log shows b1 divided by 10 to one decimal, so 58 appears as "-5.8".
                    Dim logtext As String = "-" & Math.Round(b1 / 10, 1).ToString & " Virtus for loss of Zone"

                    ' The log row goes to the list from SE_Data entry 372, with the regime id, "5"
                    ' and the text in its first three columns.
                    a = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 372, 0, 0))
                    game.Data.StringListObj(a).AddRowWithData(regnr.ToString, "5", logtext, "0", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                End If
            End If
        End If

    End Sub

End Class
