' Builds the screens for picking the zone that gets a new asset, for changing or revoking an
' asset's delegated zone, and for starting construction, plus helpers that lay out a vidcom
' screen. Each screen routine resolves string lists with CheckStringlistID and GetStringListByID
' and reads the last click through CheckUDSKey (CHOICE, ZONE, REVOKE, ASSETID, NEWCITY). It then
' clears the IO area and adds texts and buttons whose key and value come back as UDS keys when the
' linked event runs again. The construction screen calls Helper_Vidcom_Setup, Helper_Vidcom_Text
' and helper_vidcom_buttons in that order to show its acknowledgement. Helper_Vidcom_Text also
' consumes the skill-roll text group kept on game.EditObj.
Partial Public Class EventRelatedClass

#Region "Hardcoded Scenario Specific Code"
    ''' <summary>
    ''' Lists the zones around the zone in the present data's ZONE row that belong to the regime
    ''' whose turn it is. Each one becomes a button that writes its zone id under the key ZONE and
    ''' runs event row2. If the zone has no neighbour slots, only an explanation is shown.
    ''' </summary>
    Public Sub Hardcoded_Gui_Construction_Zone(ByVal feedback As Integer)
        'This code is supposed to be triggered when the user tries to construct an asset in an enemy zone and is asked to pick a friendly zone to delegate the construction
        Dim libName As String = "SE_Data"
        ' Each list is resolved in two steps: CheckStringlistID maps a library name and number to
        ' an id, and GetStringListByID turns that id into the index used with
        ' game.Data.StringListObj.
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim presentListId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim presentDataId As Integer = game.HandyFunctionsObj.GetStringListByID(presentListId)
        Dim tstrid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        Dim tstr7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 157, 0, 0))
        Dim tstr1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        Dim tstr8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim tstr18 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim tstr12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        Dim tstr16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))
        Dim tstr6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 156, 0, 0))
        ' The current regime's id is the value compared with zone owner column 8 when filtering
        ' buttons.
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim charListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 196, 0, 0))
        Dim tstr20 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 204, 0, 0))
        Dim tstr21 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 210, 0, 0))

        ' Val turns a missing or non-numeric key into 0, so a fresh screen sees CHOICE 0.
        Dim choiceInput As Integer = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))

        Dim neighbourZs As Integer, ownerNr As Integer
        ' The zone row is read from column 1 of the row keyed "ZONE" in the present data list.
        Dim chosenZs As Integer = CInt(Val(game.Data.StringListObj(presentDataId).GetData(0, "ZONE", 1)))
        Dim zoneId As Integer = chosenZs
        Dim zoneName As String = game.Data.StringListObj(tstrid).GetData(0, zoneId, 7)

        Dim localList As SimpleList
        Dim counter As Integer, row2 As Integer
        ' The returned list's Id entries are row indices into the zone list at tstrid, read
        ' directly with Data(row, column); Counter is the last index, so -1 means no neighbours.
        localList = helper_GetZoneNeighbourSlots(zoneId)

        ' The speaker is found with Helper_GetCharacterId using 8. Columns 2, 3 and 4 of the
        ' character list give the name, title and family name, and the shown name is title plus
        ' family name.
        Dim charId As Integer = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        Dim gott As Integer = charId
        Dim charName As String = game.Data.StringListObj(charListId).GetData(0, gott, 2)
        Dim taitl As String = game.Data.StringListObj(charListId).GetData(0, gott, 3)
        Dim familyName As String = game.Data.StringListObj(charListId).GetData(0, gott, 4)
        Dim jobTitle As String = Helper_GetCharacterJobTitle(gott, False, False)

        Dim gottName As String = taitl & " " & familyName
        Dim outString As String

        Call IO_AddClear()

        Dim xpos As Integer = 50
        Dim ypos As Integer = 50
        Dim maxWidth As Integer = 800

        ' Every button on this screen passes row2, the event found by library SE_Present number
        ' 107, so any click runs that event.
        row2 = CheckGetEventByLib("SE_Present", 107, 0, 0)

        outString = "shadow/random/bg_secretary.png"
        ' The 800x200 backdrop is added before the portrait at 100,75 and the texts at x 250, so
        ' they appear on top of it.
        Call IO_AddTemporaryPic(50, 50, 800, 200, outString, Color.White, 0)
        Call Helper_AddPortraitUdsCode(gott, 100, 75, 100, 140, regimeId, 0, "", -1, -1, False, "", "", 0, 0)
        outString = gottName
        Call IO_AddText(outString, 250, 80, 800, IO_ColNr.White, IO_FontNr.RegularBigger, False, False, False, False)
        outString = jobTitle
        Call IO_AddText(outString, 250, 110, 800, IO_ColNr.White, IO_FontNr.Regular, False, False, False, False)
        outString = "@Capitol"
        Call IO_AddText(outString, 250, 135, 800, IO_ColNr.White, IO_FontNr.Regular, False, False, False, False)

        xpos = 50
        ypos = 260

        ' CHOICE is passed back as a hidden value so the event run by a zone button still knows
        ' which asset type was picked.
        Call IO_AddHidden("CHOICE", choiceInput)

        ' If neighbours exist but none is owned by the current regime, the loop adds nothing and
        ' only Cancel is offered.
        If localList.Counter > -1 Then
            ' charName is reused here for the asset type name, taken from column 1 of the row
            ' keyed by the chosen asset type.
            charName = game.Data.StringListObj(tstr18).GetData(0, choiceInput, 1)
            outString = "The chosen hex is outside a friendly zone. Which zone should the new to build " & charName & " be delegated too?."
            Call IO_AddText(outString, xpos, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ypos += 65

            For counter = 0 To localList.Counter
                ' Column 0 of a zone row holds the zone id that the button returns, and column 8
                ' holds the owner compared with regimeId.
                neighbourZs = CInt(Val(game.Data.StringListObj(tstrid).Data(localList.Id(counter), 0)))
                ownerNr = CInt(Val(game.Data.StringListObj(tstrid).Data(localList.Id(counter), 8)))
                If ownerNr = regimeId Then
                    charName = game.Data.StringListObj(tstrid).Data(localList.Id(counter), 7)
                    ' Buttons are drawn 10 pixels above ypos and each accepted zone advances ypos
                    ' by 45, so skipped zones leave no gaps.
                    Call IO_AddButton(charName, xpos, ypos - 10, 600, "ZONE", neighbourZs, 0, "Select this zone to delegate the to build asset too", row2, 0)
                    ypos += 45
                End If
            Next counter
            ' Cancel writes CHOICE 0. The construction screen only starts building when CHOICE is
            ' above 0.
            Call IO_AddButton("Cancel", xpos, ypos - 10, 600, "CHOICE", 0, 0, "Abort construction", row2, 0)
        Else
            outString = "It is impossible to commence construction since there are no friendly zone neighbouring the chosen enemy zone."
            Call IO_AddText(outString, xpos, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

    End Sub
    ''' <summary>
    ''' Works in three modes chosen by the last click. REVOKE above 0 resets the asset's zone to the
    ''' zone of its hex. CHOICE above 0 delegates the asset to that zone. Otherwise it draws the
    ''' selection screen, whose buttons feed those keys back through event row.
    ''' </summary>
    Public Sub Hardcoded_Gui_Asset_Change_Zone(ByVal feedback As Integer)
        'This code is supposed to be triggered when the user tries to change the delegated zone of an asset
        Dim libName As String = "SE_Data"
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim presentListId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim presentDataId As Integer = game.HandyFunctionsObj.GetStringListByID(presentListId)
        Dim tstrid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        Dim tstr7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 157, 0, 0))
        Dim tstr1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        Dim tstr8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim tstr18 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim tstr12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        Dim tstr16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))
        Dim tstr6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 156, 0, 0))
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim charListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 196, 0, 0))
        Dim tstr20 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 204, 0, 0))
        Dim tstr21 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 210, 0, 0))

        Dim choiceInput As Integer = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        Dim choiceRevoke As Integer = CInt(Val(CheckUDSKey("REVOKE", "", 0, 0)))

        ' The IO area is cleared before the early exits, so Cancel and a missing asset id both
        ' leave an empty screen.
        Call IO_AddClear()

        ' 9999 is the value written by this screen's own Cancel button.
        If choiceInput = 9999 Then Exit Sub 'Clicked the cancel option

        Dim assetId As Integer = CInt(Val(CheckUDSKey("ASSETID", "", 0, 0)))
        ' ASSETID is set as a hidden value by the selection screen. Without it no asset row can be
        ' addressed.
        If assetId < 1 Then Exit Sub 'lost eventvar

        Dim neighbourZs As Integer, counter As Integer, ownerNr As Integer, maxWidth As Integer, xpos As Integer, ypos As Integer
        ' Asset rows are addressed by asset id through key column 9. Column 0 is the zone the
        ' asset counts for, 1 the asset type, 3 and 4 its hex, and 14 the delegated zone (0 when
        ' none).
        Dim assetZs As Integer = CInt(Val(game.Data.StringListObj(tstr8).GetData(9, assetId, 0)))
        Dim currZName As String
        ' rowId is the zone list row of the asset's current zone, used later to mark that zone's
        ' button with a star.
        Dim rowId As Integer = game.Data.StringListObj(tstrid).FindRow(0, assetZs)
        Dim origX As Integer = CInt(Val(game.Data.StringListObj(tstr8).GetData(9, assetId, 3)))
        Dim origY As Integer = CInt(Val(game.Data.StringListObj(tstr8).GetData(9, assetId, 4)))
        Dim chosenZs As Integer = CInt(Val(game.Data.StringListObj(tstr8).GetData(9, assetId, 1)))
        Dim delegateZs As Integer = CInt(Val(game.Data.StringListObj(tstr8).GetData(9, assetId, 14)))
        currZName = game.Data.StringListObj(tstrid).GetData(0, assetZs, 7)

        Dim assVal As Integer
        ' assVal is the zone stored in the hex's Zones library variable, the asset's home zone. It
        ' can differ from assetZs once the asset has been delegated.
        assVal = CInt(CheckLibVarHex(origX, origY, libName, "Zones"))

        ' Column 5 of the asset type row decides whether any zone buttons are offered; at 0 or
        ' below only Revoke and Cancel appear.
        Dim newRegime As Integer = CInt(Val(game.Data.StringListObj(tstr18).GetData(0, chosenZs, 5)))

        'Do something depending on whether the zone was revoked or the zone was set
        If choiceRevoke > 0 Then
            ' Revoking puts column 0 back to the hex's own zone and clears column 14, so the asset
            ' is no longer delegated.
            game.Data.StringListObj(tstr8).SetData(9, assetId, 0, assVal, False)
            'Reset the relegation to the same as the Zone
            game.Data.StringListObj(tstr8).SetData(9, assetId, 14, 0, False)
            'Remove marking of the delegated zone
            counter = game.Data.FindSmallPic(165, "SE_Graphics")
            ' FindSmallPic gives -1 when the marker picture is absent. Only the first of the three
            ' sprite slots holding the marker is cleared.
            If counter > -1 Then
                If game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite = counter Then
                    game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite = -1
                ElseIf game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite2 = counter Then
                    game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite2 = -1
                ElseIf game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite3 = counter Then
                    game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite3 = -1
                End If
            End If

        ElseIf choiceInput > 0 Then
            'Add marking of the delegated zone
            counter = game.Data.FindSmallPic(165, "SE_Graphics")
            If counter > -1 Then
                ' The marker goes into the first free slot (value -1). If all three slots are
                ' taken, no marker is added, but the zone is still changed below.
                If game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite = -1 Then
                    game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite = counter
                ElseIf game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite2 = -1 Then
                    game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite2 = counter
                ElseIf game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite3 = -1 Then
                    game.Data.MapObj(0).HexObj(origX, origY).SpecialSprite3 = counter
                End If
            End If
            ' Columns 0 and 14 both get the chosen zone id, so the asset counts for that zone and
            ' is recorded as delegated.
            game.Data.StringListObj(tstr8).SetData(9, assetId, 0, choiceInput, False)
            game.Data.StringListObj(tstr8).SetData(9, assetId, 14, choiceInput, False)

        Else

            Dim zoneName As String
            Dim localList As SimpleList
            Dim depth As Integer
            Dim row As Integer
            Dim outString As String

            zoneName = game.Data.StringListObj(tstrid).GetData(0, assVal, 7)
            localList = helper_GetZoneNeighbourSlots(assVal)
            ' The hex's own zone row is added to its neighbour list, so it is offered alongside
            ' the neighbours.
            Call localList.Add(game.Data.StringListObj(tstrid).FindRow(0, assVal), 1, 0, 0, 0, 0, 0, True, False)

            Dim charId As Integer = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
            Dim gott As Integer = charId
            depth = 0
            Dim charName As String = game.Data.StringListObj(charListId).GetData(0, gott, 2)
            Dim taitl As String = game.Data.StringListObj(charListId).GetData(0, gott, 3)
            Dim familyName As String = game.Data.StringListObj(charListId).GetData(0, gott, 4)
            Dim jobTitle As String = Helper_GetCharacterJobTitle(gott, False, False)
            Dim gottName As String = taitl & " " & familyName

            xpos = 50
            ypos = 50
            maxWidth = 800

            row = CheckGetEventByLib("SE_Present", 569, 0, 0)

            ' The asset id travels as a hidden value, so the next run of this routine can find the
            ' same asset row.
            Call IO_AddHidden("ASSETID", assetId)

            outString = "Delegate Asset"
            Call IO_AddText(outString, xpos, ypos, 800, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
            ypos += 30
            charName = game.Data.StringListObj(tstr18).GetData(0, chosenZs, 1)

            Dim counter2 As Integer
            Dim feudalBlocked As Boolean
            Dim politicsListId As Integer, feudalLevel As Integer, dynastyNr As Integer

            outString = "Select the new zone the " & charName & " in " & zoneName & " should be subject too. Currently it is assigned to " & currZName & "."
            Call IO_AddText(outString, xpos, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ypos += 65

            depth = 0
            charName = "Revoke delegation"
            ' With no current delegation, Revoke is added with value 0 and flag 1. A click then
            ' leaves REVOKE at 0, so the revoke branch does not run.
            If delegateZs < 1 Then depth = 1

            If depth = 1 Then
                Call IO_AddButton(charName, xpos, ypos - 10, 600, "REVOKE", 0, depth, "Cancel the current delegation setting.", row, 0)
            Else
                Call IO_AddButton(charName, xpos, ypos - 10, 600, "REVOKE", 1, depth, "Cancel the current delegation setting. Resets to " & zoneName & ".", row, 0)
            End If
            ypos += 65

            If newRegime > 0 Then
                For counter2 = 0 To localList.Counter
                    neighbourZs = CInt(Val(game.Data.StringListObj(tstrid).Data(localList.Id(counter2), 0)))
                    ownerNr = CInt(Val(game.Data.StringListObj(tstrid).Data(localList.Id(counter2), 8)))
                    If ownerNr = regimeId Then
                        charName = game.Data.StringListObj(tstrid).Data(localList.Id(counter2), 7)
                        depth = 0
                        ' The button for the zone the asset currently counts for gets a trailing
                        ' "*" and its own tooltip.
                        If localList.Id(counter2) = rowId Then depth = 1
                        feudalBlocked = False
                        ' The feudal block applies only when politics is enabled, the current
                        ' regime's feudalLevel is above 0, and the target zone's dynasty entry in
                        ' tstr1 is above 0. The politics list resolved here is the same SE_Data
                        ' 210 list as tstr21.
                        If game.EventRelatedObj.Helper_PolticsEnabled() Then
                            politicsListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
                            feudalLevel = CInt(Val(game.Data.StringListObj(politicsListId).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "feudalLevel", 2)))
                            If feudalLevel > 0 Then
                                dynastyNr = CInt(Val(game.Data.StringListObj(tstr1).GetData2(0, neighbourZs, 1, "dynasty", 2)))
                                If dynastyNr > 0 Then feudalBlocked = True
                            End If
                        End If
                        If feudalBlocked Then
                            ' A blocked zone is still listed, but with flag 1 and event row -1
                            ' instead of row.
                            Call IO_AddButton(charName, xpos, ypos - 10, 600, "CHOICE", neighbourZs, 1, "Feudal Code prohibits delegating Assets to or from a Feudal Fief Zone.", -1, 0)
                        ElseIf depth = 1 Then
                            Call IO_AddButton(charName & "*", xpos, ypos - 10, 600, "CHOICE", neighbourZs, 0, "Select current zone to pre-delegate the asset too", row, 0)
                        Else
                            Call IO_AddButton(charName, xpos, ypos - 10, 600, "CHOICE", neighbourZs, 0, "Select this zone to delegate the asset too", row, 0)
                        End If
                        ypos += 45
                    End If
                Next counter2
            End If

            ' The 9999 written here is caught at the top of the routine before any asset data is
            ' touched.
            Call IO_AddButton("Cancel", xpos, ypos - 10, 600, "CHOICE", 9999, 0, "Leave this window", row, 0)

        End If

    End Sub
    ''' <summary>
    ''' Starts building an asset. The zone and hex come from the present data rows ZONE, X and Y,
    ''' and a ZONE key above 0 from the zone picker replaces the zone. A vidcom acknowledgement is
    ''' shown only when CHOICE holds an asset type above 0.
    ''' </summary>
    Public Sub Hardcoded_Gui_ConstructionCommence(ByVal feedback As Integer)
        Dim libName As String = "SE_Data"
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim presentListId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim presentDataId As Integer = game.HandyFunctionsObj.GetStringListByID(presentListId)
        Dim tstrid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        Dim tstr1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        Dim tstr8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim tstr18 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim tstr12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        Dim tstr16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))
        Dim tstr6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 156, 0, 0))
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim charListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 196, 0, 0))
        Dim tstr20 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 204, 0, 0))
        Dim tstr21 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 210, 0, 0))

        Dim choiceInput As Integer = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))

        Dim chosenZs As Integer = CInt(Val(game.Data.StringListObj(presentDataId).GetData(0, "ZONE", 1)))
        Dim chosenX As Integer = CInt(Val(game.Data.StringListObj(presentDataId).GetData(0, "X", 1)))
        Dim chosenY As Integer = CInt(Val(game.Data.StringListObj(presentDataId).GetData(0, "Y", 1)))

        Dim newZs As Integer = CInt(Val(CheckUDSKey("ZONE", "", 0, 0)))
        ' Example: present data ZONE 12 and a clicked zone button worth 7 make assVal 7. With no
        ' click, ZONE reads 0 and 12 is kept.
        If newZs > 0 Then chosenZs = newZs

        Dim assVal As Integer
        assVal = chosenZs
        Dim zoneName As String

        zoneName = game.Data.StringListObj(tstrid).GetData(0, assVal, 7)

        ' This looks up the id of the ownZoneFlag library variable, which is written on the chosen
        ' hex when NEWCITY is set.
        Dim subHexLibId As Integer = game.Data.FindLibVar("ownZoneFlag", libName)

        Dim newCity As Integer = CInt(Val(CheckUDSKey("NEWCITY", "", 0, 0)))
        If newCity > 0 Then
            ' This deduction and the hex flag happen before the CHOICE check, so they take place
            ' even when no construction starts.
            game.Data.RegimeObj(game.Data.Turn).ResPts -= 5
            game.Data.MapObj(0).HexObj(chosenX, chosenY).SetHexLibVarValue(subHexLibId, 1)
        End If

        ' The speaker is looked up with 10 and the target zone. If that gives no id above 0, it
        ' falls back to the 8 lookup used by the other screens.
        Dim gott As Integer = Helper_GetCharacterId(regimeId, 10, assVal, 0, -1)

        If gott < 1 Then gott = Helper_GetCharacterId(regimeId, 8, -1, -1, -1)
        Dim charName As String = game.Data.StringListObj(charListId).GetData(0, gott, 2)
        Dim taitl As String = game.Data.StringListObj(charListId).GetData(0, gott, 3)
        Dim familyName As String = game.Data.StringListObj(charListId).GetData(0, gott, 4)
        Dim jobTitle As String = Helper_GetCharacterJobTitle(gott, False, False)
        Dim gottName As String = taitl & " " & familyName

        Call IO_AddClear()

        Dim xpos As Integer = 50
        Dim ypos As Integer = 50
        Dim maxWidth As Integer = 1000

        ' Name, title and job read above are not used on this path; the vidcom helpers read the
        ' character again from gott.
        If choiceInput > 0 Then
            charName = game.Data.StringListObj(tstr18).GetData(0, choiceInput, 1)
            Dim vidcomText As String = "Commenced construction of " & charName & "."
            ' Order matters: Setup draws the frame, portrait and name lines, Text then writes the
            ' message and clears the skill-roll group, and buttons with Nothing adds a single OK.
            ' Setup and Text both get False, giving the same 115 pixel left offset that buttons
            ' uses.
            Call Helper_PlayWav_Acknowledged(gott, False)
            Call Helper_Vidcom_Setup(gott, False)
            Call Helper_Vidcom_Text(vidcomText, False)
            Call helper_vidcom_buttons(Nothing, False)
            Call SetUDSKey("BACKUPSKIP", 1)
            Call IO_AddHidden("CLOSEPOPUP", 1)

            ' Construction is started with the zone, the hex and the asset type taken from CHOICE.
            Call Helper_StartAssetConstruction(assVal, chosenX, chosenY, choiceInput)

            game.EditObj.interfaceCue = 2
        End If


        ' This runs on every path, including when CHOICE is 0 and nothing was built.
        game.EditObj.UDSinputCounter = -1

    End Sub

#End Region


#Region "Helper"
    Public Sub Helper_Vidcom_Setup(ByVal charId As Integer, ByVal withButtonSpace As Boolean)
        'This routine is used to set up most of the elements of a Vidcom event, both the right sided portrait event pic and the portrait with illustration and the left sided character info
        'and the top banner text.
        Dim tstrid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        ' The character list is SE_Data 196, the same list the screen routines use, with the same
        ' name, title and family columns.
        Dim charName As String = game.Data.StringListObj(tstrid).GetData(0, charId, 2)
        Dim taitl As String = game.Data.StringListObj(tstrid).GetData(0, charId, 3)
        Dim familyName As String = game.Data.StringListObj(tstrid).GetData(0, charId, 4)
        Dim jobTitle As String = Helper_GetCharacterJobTitle(charId, False, False)

        Dim gottName As String = taitl & " " & familyName

        Dim secondLine As String = jobTitle

        Dim bannerImgInt As Integer
        Dim outString As String

        ' Sets the hidden nobackground key to 1 for this screen.
        Call IO_AddHidden("nobackground", 1)

        Dim additionalLeftSpace As Integer
        Dim noLine As Integer = 0

        If withButtonSpace = False Then
            additionalLeftSpace = 115
        Else
            additionalLeftSpace = 0
        End If

        If game.HandyFunctionsObj.useNewGfxPortrait() = True Then
            'do nothing
        Else
            'Add the character portrait on the left
            Call Helper_AddPortraitUdsCode(charId, additionalLeftSpace + 48, 179, 200, 280, game.Data.Turn, 0, "", 0, -1, True, "", "", 0, 2)
        End If

        If withButtonSpace = True Then
            'Get the portrait image with button space
            bannerImgInt = game.Data.FindEventPic("", 13, "SE_Present")
        Else
            bannerImgInt = game.Data.FindEventPic("", 12, "SE_Present")
        End If

        If game.HandyFunctionsObj.useNewGfxPortrait() = True Then
            Call Helper_AddPortraitUdsCode(charId, additionalLeftSpace + 48, 179, 195, 272, game.Data.Turn, 0, "", 0, -1, True, "", "", 0, 2)
            'Add the Right side Event pic frame
            Call IO_AddEventPic(0, 0, 1280, 700, bannerImgInt)
        Else
            'Add the Right side Event pic frame
            Call IO_AddEventPic(0, 0, 1280, 700, bannerImgInt)
        End If

        'Character name and info texts
        If CInt(Val(game.Data.Designer)) >= 220 Then
            ' Column 83 holds a rank number. Example: rank 3 turns "Title Family" into a quoted
            ' rank string before the name, and the job line gains ", Rank #3"; rank 0 adds
            ' nothing.
            Dim counter As Integer = CInt(Val(game.Data.StringListObj(tstrid).GetData(0, charId, 83)))
            If counter > 0 Then
                Dim rankString As String = Helper_GetRankString(charId)
                gottName = """" & rankString & """ " & gottName
                secondLine = secondLine & ", Rank #" & counter.ToString
            End If
        End If

        outString = gottName
        ' Both lines are centred: the name at y 128 over 255 pixels and the job line at y 488 over
        ' 225 pixels, each shifted by the same left offset as the portrait.
        Call IO_AddTextCenter(outString, additionalLeftSpace + 35, noLine + 128, 255, IO_ColNr.White, IO_FontNr.Digital)
        outString = secondLine
        Call IO_AddTextCenter(outString, additionalLeftSpace + 35, noLine + 488, 225, IO_ColNr.Gray, IO_FontNr.Digital)

    End Sub
    ''' <summary>
    ''' Writes the message into a 620 pixel column at x 325 plus the offset. When IO_AddText, called
    ''' with its eighth argument True, returns more than 380, the text is cut back line by line
    ''' until it fits.
    ''' </summary>
    Public Sub Helper_Vidcom_Text(ByVal textString As String, Optional withButtonSpace As Boolean = True)
        'This routine is used to display text on the Vidcom screen and adjust the size of the font to fit.
        Dim counter As Integer
        Dim noLine As Integer
        Dim counter2 As Integer, rowNr As Integer
        Dim counter3 As Integer
        Dim tstr18 As String
        Dim rowString As String
        Dim counter4 As Integer, rowString3 As String, rowString4 As String
        Dim additionalLeftSpace As Integer

        noLine = 0

        If withButtonSpace = False Then
            additionalLeftSpace = 115
        Else
            additionalLeftSpace = 0
        End If

        ' Each " 000" becomes " 0" before measuring, so the text is measured as it will be shown.
        textString = textString.Replace(" 000", " 0")
        counter = IO_AddText(textString, additionalLeftSpace + 325, noLine + 125, 620, IO_ColNr.Black, IO_FontNr.Regular, False, True, False, True)
        If counter > 380 Then
            counter2 = 0
            counter3 = 0
            ' Each pass cuts the text at its last line break and measures again. If no break
            ' remains, nothing changes, and the pass limit below ends the loop after 400 tries.
            Do While counter > 380
                rowString = textString
                rowNr = -1
                counter4 = -2
                ' The inner loop walks InStr through every vbCrLf from position 2 on, so rowNr
                ' ends at the last break. Example: "A", break, "B", break, "C" has breaks at 2 and
                ' 5, so rowNr becomes 5 and Left keeps "A", break, "B" and the CR. With no break,
                ' rowNr stays -2.
                Do While counter4 > 0 Or counter4 = -2
                    rowNr = counter4
                    If counter4 < 1 Then counter4 = 1
                    counter4 = InStr(counter4 + 1, rowString, vbCrLf)
                Loop
                If rowNr > 0 Then
                    textString = Left(textString, rowNr)
                    counter3 += 1
                End If
                ' The longer word forms are checked first. Replacing "roll" while the text holds
                ' "rolled" would also wrap the start of "rolled".
                If game.EditObj.se1_skillRollTempTextGroupInUse = True Then
                    tstr18 = ""
                    If InStr(textString, "rolled") > 0 Then
                        tstr18 = "rolled"
                    ElseIf InStr(textString, "Rolled") > 0 Then
                        tstr18 = "Rolled"
                    ElseIf InStr(textString, "roll") > 0 Then
                        tstr18 = "roll"
                    ElseIf InStr(textString, "Roll") > 0 Then
                        tstr18 = "Roll"
                    End If
                    ' Text that already has a "<roll" style tag is left alone. This also stops a
                    ' second pass of the outer loop from wrapping the "<<rolled" tag that an
                    ' earlier pass inserted.
                    If InStr(textString, "<rolled") > 0 Or InStr(textString, "<Rolled") > 0 Or InStr(textString, "<roll") > 0 Or InStr(textString, "<Roll") > 0 Then tstr18 = ""
                    If tstr18.Length > 1 And game.EditObj.se1_skillRollTempTextGroup.Length > 0 Then
                        rowString3 = ""
                        ' The word becomes a tag of the form <<word;Skill Roll(s) made;group>>.
                        ' Replace changes every occurrence of that exact case of the word.
                        rowString4 = "<<" & tstr18 & ";Skill Roll(s) made;" & game.EditObj.se1_skillRollTempTextGroup & ">>"
                        textString = textString.Replace(tstr18, rowString4)
                    End If
                End If

                counter = IO_AddText(textString, additionalLeftSpace + 325, noLine + 125, 620, IO_ColNr.Black, IO_FontNr.Regular, False, True, False, True)
                counter2 += 1
                If counter2 > 399 Then Exit Do
            Loop
            ' counter3 counts the cuts. "..." is added only when at least one line was dropped.
            If counter3 > 0 Then
                textString = textString & "..."
            End If
            Call IO_AddText(textString, additionalLeftSpace + 325, noLine + 125, 620, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        Else
            ' This branch applies the same skill-roll tagging as the fitting loop, without
            ' measuring.
            If game.EditObj.se1_skillRollTempTextGroupInUse = True Then
                tstr18 = ""
                If InStr(textString, "rolled") > 0 Then
                    tstr18 = "rolled"
                ElseIf InStr(textString, "Rolled") > 0 Then
                    tstr18 = "Rolled"
                ElseIf InStr(textString, "roll") > 0 Then
                    tstr18 = "roll"
                ElseIf InStr(textString, "Roll") > 0 Then
                    tstr18 = "Roll"
                End If
                If InStr(textString, "<rolled") > 0 Or InStr(textString, "<Rolled") > 0 Or InStr(textString, "<roll") > 0 Or InStr(textString, "<Roll") > 0 Then tstr18 = ""
                If tstr18.Length > 1 And game.EditObj.se1_skillRollTempTextGroup.Length > 0 Then
                    rowString3 = ""
                    rowString4 = "<<" & tstr18 & ";Skill Roll(s) made;" & game.EditObj.se1_skillRollTempTextGroup & ">>"
                    textString = textString.Replace(tstr18, rowString4)
                End If
            End If
            'Add the vidcom narrator string
            Call IO_AddText(textString, additionalLeftSpace + 325, noLine + 125, 620, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

        ' The skill-roll group is cleared after every call, so a group set for one message is
        ' never attached to the next.
        game.EditObj.se1_skillRollTempTextGroupInUse = False
        game.EditObj.se1_skillRollTempTextGroup = ""

    End Sub
    ''' <summary>
    ''' Adds the vidcom answer buttons from a string list whose column 0 gives the kind of each row.
    ''' Kind 1 is stacked in the right column at x 1010, 40 pixels apart. Kind 2 is the wide button
    ''' at the bottom. Other values add nothing. With no list, a single OK button is added and the
    ''' routine returns.
    ''' </summary>
    Public Sub helper_vidcom_buttons(Optional ByRef tstr As StringListClass = Nothing, Optional withButtonSpace As Boolean = True)
        Dim noButtons As Integer, rowNr As Integer
        Dim buttonOdd As Boolean
        Dim ypos As Integer
        Dim tstr2 As String
        Dim charId As Integer, nextButton As Integer
        Dim tstr3 As String, tstr5 As String
        Dim tstr1 As Integer, buttonheight As Integer
        Dim xpos As Integer = 1010
        Dim additionalLeftSpace As Integer
        Dim buttonYoffset As Integer = 112
        buttonheight = 220

        If withButtonSpace = False Then
            additionalLeftSpace = 115
        Else
            additionalLeftSpace = 0
        End If

        buttonOdd = False
        ' Length is used as the last row index: loops run from 0 to Length inclusive, and a value
        ' below 0 means the list has no rows.
        If IsNothing(tstr) = True Then
            buttonOdd = True
        ElseIf tstr.Length < 0 Then
            buttonOdd = True
        End If

        If buttonOdd = True Then
            ' The OK button has an empty key and event row -1.
            Call IO_AddButton("OK", additionalLeftSpace + 315, 585, 648, "", 0, 0, "Click to continue", -1, 2)
            Exit Sub
        End If

        'Count how many option boxes there are
        noButtons = 0
        Dim tstr4 As Integer
        For rowNr = 0 To tstr.Length
            tstr4 = CInt(Val(tstr.Data(rowNr, 0)))
            If tstr4 = 1 Then noButtons += 1
        Next rowNr

        ' The stack is centred on y 312 (112 + 200). Example: 3 kind-1 rows give ypos 200 - 60 =
        ' 140, so buttons sit at 252, 292 and 332.
        ypos = 200 - CInt(noButtons * (40) / 2)
        buttonYoffset += ypos
        'Add the buttons.

        For rowNr = 0 To tstr.Length
            tstr4 = CInt(Val(tstr.Data(rowNr, 0)))
            tstr2 = tstr.Data(rowNr, 1)
            tstr3 = tstr.Data(rowNr, 2)
            ' Columns 1 to 6 are the caption, key, value, next-button argument, tooltip, and the
            ' value passed in the position other calls use for the event row.
            tstr1 = CInt(Val(tstr.Data(rowNr, 3)))
            nextButton = CInt(Val(tstr.Data(rowNr, 4)))
            tstr5 = tstr.Data(rowNr, 5)
            charId = CInt(Val(tstr.Data(rowNr, 6)))

            If tstr4 = 1 Then
                Call IO_AddButton(tstr2, xpos, buttonYoffset, buttonheight, tstr3, tstr1, nextButton, tstr5, charId, 2)
                buttonYoffset += 40
            ElseIf tstr4 = 2 Then
                Call IO_AddButton(tstr2, additionalLeftSpace + 315, 585, 648, tstr3, tstr1, nextButton, tstr5, charId, 2)
            End If
        Next
    End Sub
#End Region

End Class
