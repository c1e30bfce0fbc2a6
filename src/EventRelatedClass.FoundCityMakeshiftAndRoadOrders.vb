' Implements two map orders for the current regime: founding a zone on a hex and building a sealed
' road between two hexes. Both run as a chain of UI events that pass data through keys of the
' SE_Present string list: the zone popup stores ZONE, X and Y; road preparation stores ZONE, X1
' and Y1; road confirmation stores X2 and Y2. Each commence method reads those keys back together
' with the CHOICE key set by the pressed button. The road steps also share the move prediction
' held in game.EditObj.TempValue(0) and TempCameFrom(0), so Prepare must run before Confirm and
' Commence. RedimTempValue(9999, Nothing) clears that prediction once the road is finished or no
' road is needed.
Option Explicit On

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Founds the zone at the X,Y hex stored by the popup, using the SHQ unit index passed in
    ''' CHOICE. It draws settlers from the free folk count on the hex and from subformations of
    ''' units standing there, then writes the new zone's starting data, charges the regime and shows
    ''' a vidcom message. A CHOICE of 0 (Cancel) skips all of this and only resets UDSinputCounter.
    ''' </summary>
    Public Sub Hardcoded_Gui_FoundCity_Commence_Makeshift(ByVal feedback As Integer)
        Dim regime As Integer
        Dim sob, libName As String
        Dim leader, charId As Integer
        Dim FirstName, LastName, Str, tempstr As String
        Dim JobTitle As String

        libName = "SE_Data"
        ' CheckStringlistID resolves a string list by library name and number, and
        ' GetStringListByID turns that into the index used with game.Data.StringListObj.
        Dim SE_IO_ID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim SE_Present_ID As Integer = CheckStringlistID("SE_Present", 165, 0, 0) 'contains input from UDS
        Dim SE_PresentList As Integer = game.HandyFunctionsObj.GetStringListByID(SE_Present_ID)
        Dim SE_ZoneListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        Dim SE_ZoneID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        Dim SE_CharacterDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim SE_SHQDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim SE_TemplateDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        Dim SE_IDRef1ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))
        Dim SE_TechID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 196, 0, 0))
        Dim SE_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 204, 0, 0))
        Dim se_creditsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 210, 0, 0))
        Dim SE_CharacterClassesID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 289, 0, 0))

        ' Val of a missing or non-numeric key gives 0, which the code treats the same as the
        ' Cancel button.
        Dim choice As Integer = CInt(Val(Me.CheckUDSKey("CHOICE", "", 0, 0)))
        ' X and Y are the hex coordinates written to SE_Present by Hardcoded_Gui_FoundCity_Popup.
        Dim MapX As Integer = CInt(Val(game.Data.StringListObj(SE_PresentList).GetData(0, "X", 1)))
        Dim MapY As Integer = CInt(Val(game.Data.StringListObj(SE_PresentList).GetData(0, "Y", 1)))

        regime = game.Data.RegimeObj(game.Data.Turn).id
        ' The leader's first and last names are columns 3 and 4 of the leader's row in the
        ' SE_TechID list, and they are joined into sob.
        charId = Helper_GetCharacterId(regime, 8, 0, 0, -1)
        'take the first character
        leader = charId
        tempstr = game.Data.StringListObj(SE_TechID).GetData(0, leader, 2)
        FirstName = game.Data.StringListObj(SE_TechID).GetData(0, leader, 3)
        LastName = game.Data.StringListObj(SE_TechID).GetData(0, leader, 4)
        JobTitle = Helper_GetCharacterJobTitle(leader, False, False)
        sob = FirstName & " " & LastName
        IO_AddClear()

        Dim x, ZoneSize, LoyOrProd, morale, workers As Integer
        Dim unr, qty As Integer
        Dim posX, posY, picWidth As Integer
        Dim cred As Integer
        Dim AvailSettlers As Integer

        posX = 50 'start pixel(X)
        posY = 50 'start pixel(Y)
        picWidth = 1000 'width of pic we have

        ' choice holds the unit index of the SHQ picked in the popup, so it also becomes the HQ of
        ' the hex's location.
        If choice > 0 Then
            LoyOrProd = choice
            ' Helper_NewZone must run first, because the zone id is then read from the hex's
            ' "zones" library variable, which is the value it leaves there.
            Me.Helper_NewZone(MapX, MapY)
            Dim varIndexA As Integer = game.Data.FindLibVar("zones", libName)
            Dim zoneID As Integer = game.Data.MapObj(0).HexObj(MapX, MapY).GetHexLibVarValue(varIndexA)
            x = game.Data.MapObj(0).HexObj(MapX, MapY).Location
            If x > -1 Then
                ' The HQ is only set when the hex has a location (index above -1).
                game.Data.LocObj(x).HQ = LoyOrProd
            End If
            ' The asset is added to the new zone at this hex with the value 710.
            Me.Helper_AddAsset(zoneID, MapX, MapY, 710, True)
            Dim ZoneName As String = game.Data.StringListObj(SE_ZoneListID).GetData(0, zoneID, 7)
            ' Column 6 of the zone's row in the zone list keeps the ID of the hex's location, so
            ' the zone and the location point to each other.
            If game.Data.MapObj(0).HexObj(MapX, MapY).Location > -1 Then
                game.Data.StringListObj(SE_ZoneListID).SetData(0, zoneID, 6, game.Data.LocObj(game.Data.MapObj(0).HexObj(MapX, MapY).Location).ID, False)
                game.Data.LocObj(game.Data.MapObj(0).HexObj(MapX, MapY).Location).HQ = LoyOrProd
            End If
            Me.Helper_SetLocationTypeForHex(MapX, MapY, MapX, MapY)

            ' ZoneSize counts the population capacity still open; each settler drawn below lowers
            ' it, and drawing stops once it reaches 0.
            ZoneSize = 500 'the max amount of pop allowed to migrate to a free folk zone

            'Is the hex an existing "free folk zone?
            AvailSettlers = CInt(game.EventRelatedObj.CheckLibVarHex(MapX, MapY, "SE_Data", "freefolk"))
            ' Free folk values below 6 fill 100 of capacity per step above 1: a value of 3 gives
            ' ZoneSize 500 - 200 = 300, and values of 0 or 1 leave it at 500. Values of 6 or more
            ' fill the whole zone at once.
            If AvailSettlers < 6 Then
                ZoneSize -= System.Math.Max(0, AvailSettlers - 1) * 100
            Else
                AvailSettlers -= 5 '5,6,7 = 1,2,3
                ZoneSize = 0
            End If
            ' With ZoneSize 300, workers is (500 - 300) / 100 = 2 and morale starts at 100; a full
            ' zone gives 5 workers and morale 250. With no free folk, both stay 0.
            workers = CInt((500 - ZoneSize) / 100)
            If workers > 0 Then morale = 50 * workers


            'Check for SFQuit and loot

            Dim GO As Boolean = False
            Dim SFCounter As Integer = 0
            Dim sffix As SimpleList

            ' Each pass rebuilds the candidate list, so quantities lowered by earlier passes are
            ' taken into account.
            Do While GO = False
                sffix = New SimpleList
                ' UnitCounter and SFCount are last indexes, so the loops are inclusive and run
                ' zero times when they are -1.
                For i As Integer = 0 To game.Data.MapObj(0).HexObj(MapX, MapY).UnitCounter
                    unr = game.Data.MapObj(0).HexObj(MapX, MapY).UnitList(i)
                    qty = 0
                    For ii As Integer = 0 To game.Data.UnitObj(unr).SFCount
                        x = game.Data.UnitObj(unr).SFList(ii)
                        qty += game.Data.SFObj(x).Qty
                    Next ii
                    ' Only units holding more than one troop in total can give a settler, so a
                    ' draw never takes a unit's last remaining troop.
                    If qty > 1 Then
                        For ii As Integer = 0 To game.Data.UnitObj(unr).SFCount
                            x = game.Data.UnitObj(unr).SFList(ii)
                            ' Each subformation is weighted by ten times its quantity, and its
                            ' unit index is stored as data, so larger groups are drawn more often.
                            sffix.Add(x, game.Data.SFObj(x).Qty * 10, unr, 0, 0, 0, 0, True, False)
                        Next
                    End If
                Next
                SFCounter += 1
                If sffix.Counter > -1 Then
                    ' Draws one subformation id at random by weight and removes one troop from it;
                    ' the drawn troop adds a worker and its morale.
                    unr = sffix.GetRandomIdbasedOnWeight
                    AvailSettlers = sffix.FindData(unr, 1)
                    x = game.Data.SFObj(unr).Type
                    qty = 100 'how much of the cargo is grabbed
                    ' When SFTypeVar(68) of the drawn type is above 1, it divides the capacity a
                    ' troop fills: a value of 4 gives Floor(100 / 4) = 25, so four such troops
                    ' fill what one normal troop fills.
                    If game.Data.SFTypeObj(x).SFTypeVar(68) > 1 Then
                        qty = CInt(System.Math.Floor(qty / game.Data.SFTypeObj(x).SFTypeVar(68)))
                    End If
                    ZoneSize -= qty
                    game.Data.SFObj(unr).Qty -= 1
                    workers += 1
                    morale += game.Data.SFObj(unr).Mor
                End If
                ' The 100-pass cap ends the loop even when no unit on the hex qualifies, because
                ' an empty list never lowers ZoneSize.
                If SFCounter > 99 OrElse ZoneSize <= 0 Then
                    Exit Do
                End If
            Loop

            ' Morale becomes the average per worker, with a floor of 33; for example, two free
            ' folk workers (100) plus one troop with morale 40 give 140 / 3, which rounds to 47.
            ' Max(1, workers) avoids dividing by zero.
            morale = CInt(morale / System.Math.Max(1, workers))
            If morale < 33 Then morale = 33

            'Now set the basic data for the new zone
            game.Data.StringListObj(SE_ZoneID).SetData2(0, zoneID, 1, "pop", 2, 5, True)
            game.Data.StringListObj(SE_ZoneID).SetData2(0, zoneID, 1, "popHapiness", 2, morale, True)
            game.Data.StringListObj(SE_ZoneID).SetData2(0, zoneID, 1, "popCredits", 2, 100, True)
            game.Data.StringListObj(SE_ZoneID).SetData2(0, zoneID, 1, "privateFood", 2, 20, True)
            game.Data.StringListObj(SE_ZoneID).SetData2(0, zoneID, 1, "city", 2, 1, True)

            ' Founding costs the regime 35 ResPts and 500 credits.
            game.Data.RegimeObj(game.Data.Turn).ResPts -= 35

            'pay the credits for building the new city
            cred = CInt(Val(game.Data.StringListObj(se_creditsID).GetData2(0, regime, 1, "credits", 2)))
            cred -= 500
            game.Data.StringListObj(se_creditsID).SetData2(0, regime, 1, "credits", 2, cred, False)
            Str = "You founded the Zone of " & ZoneName & "."

            ' The leader acknowledges the order and the vidcom shows the founding message with the
            ' zone name read before the zone data was written.
            Me.Helper_PlayWav_Acknowledged(leader, False)
            Me.Helper_Vidcom_Setup(leader, False)
            Me.Helper_Vidcom_Text(Str, False)
            Me.helper_vidcom_buttons(Nothing, False)
        End If

        ' Runs on both paths, so the stored UDS input is cleared whether the zone was founded or
        ' cancelled.
        game.EditObj.UDSinputCounter = -1
    End Sub

    ''' <summary>
    ''' Builds the road chosen in Hardcoded_Gui_Road_Confirm. It walks the stored predicted path
    ''' again to get the cost, takes it from the chosen SHQ's industrial points, lays the road and
    ''' shows a report. With CHOICE 0 it only clears the move prediction.
    ''' </summary>
    Public Sub Hardcoded_Gui_Road_Commence(ByVal feedback As Integer)
        Dim regime, i, y, unr, movecost As Integer
        Dim sob, libName As String
        Dim leader, charId As Integer
        Dim FirstName, LastName, tempstr As String
        Dim JobTitle As String

        libName = "SE_Data"
        Dim SE_IO_ID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim SE_Present_ID As Integer = CheckStringlistID("SE_Present", 165, 0, 0) 'contains input from UDS
        Dim SE_PresentList As Integer = game.HandyFunctionsObj.GetStringListByID(SE_Present_ID)
        Dim SE_ZoneListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        Dim SE_ZoneID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        Dim SE_CharacterDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim SE_SHQDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim SE_TemplateDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        Dim SE_IDRef1ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))
        Dim SE_TechID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 196, 0, 0))
        Dim SE_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 204, 0, 0))
        Dim se_creditsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 210, 0, 0))

        ' CHOICE is the index of the SHQ unit picked in Confirm, or 0 from its Cancel button.
        Dim choice As Integer = CInt(Val(Me.CheckUDSKey("CHOICE", "", 0, 0)))

        Dim CounterB, pic As Integer
        Dim str1, StageName As String

        ' X1,Y1 is the road's start, written by Hardcoded_Gui_Road_Prepare; X2,Y2 is its end,
        ' written by Hardcoded_Gui_Road_Confirm.
        Dim MapX As Integer = CInt(Val(game.Data.StringListObj(SE_PresentList).GetData(0, "X1", 1)))
        Dim MapY As Integer = CInt(Val(game.Data.StringListObj(SE_PresentList).GetData(0, "Y1", 1)))
        Dim MapX2 As Integer = CInt(Val(game.Data.StringListObj(SE_PresentList).GetData(0, "X2", 1)))
        Dim MapY2 As Integer = CInt(Val(game.Data.StringListObj(SE_PresentList).GetData(0, "Y2", 1)))

        regime = game.Data.RegimeObj(game.Data.Turn).id
        charId = Helper_GetCharacterId(regime, 8, 0, 0, -1)
        'take the first character
        leader = charId
        tempstr = game.Data.StringListObj(SE_TechID).GetData(0, leader, 2)
        FirstName = game.Data.StringListObj(SE_TechID).GetData(0, leader, 3)
        LastName = game.Data.StringListObj(SE_TechID).GetData(0, leader, 4)
        JobTitle = Helper_GetCharacterJobTitle(leader, False, False)
        sob = FirstName & " " & LastName
        movecost = 0
        pic = 8 'default = 8
        CounterB = 0
        IO_AddClear()
        i = 50 'start pixel(X) for dynamicpic (size100*100)
        y = 50 'start pixel(Y) for dynamicpic (size 100*100)
        Dim maxpryl As Integer = 800

        ' The path walk and its cost must match the walk in Confirm so that the amount removed is
        ' the amount the player was shown.
        If choice > 0 Then
            Dim c As Integer = 0
            Dim temploc As New Coordinate
            temploc.x = MapX2
            temploc.y = MapY2
            temploc.onmap = True
            ' Follows TempCameFrom(0) back from the end hex, one parent at a time, until the
            ' parent is the start hex.
            Do While temploc.onmap = True
                Dim parentLoc As Coordinate = game.EditObj.TempCameFrom(0).Value(temploc.x, temploc.y)
                If parentLoc.onmap = True Then
                    ' HexFacing returns a 1-based direction from the current hex to its parent,
                    ' hence the facing - 1 index into RoadType.
                    Dim facing As Integer = game.HandyFunctionsObj.HexFacing(temploc.x, temploc.y, 0, parentLoc.x, parentLoc.y, 0)
                    ' Only steps whose side has no road yet add to the cost, so running along
                    ' existing road is free.
                    If Not game.Data.MapObj(0).HexObj(temploc.x, temploc.y).RoadType(facing - 1) > 0 Then
                        c += 1
                    End If
                    temploc = parentLoc
                End If
                If parentLoc.x = MapX And parentLoc.y = MapY Then
                    Exit Do
                End If
            Loop
            ' Each step without a road costs 30 points: a path with 4 such steps costs 120.
            movecost = 30 * c
            unr = choice
            ' Item 8 in the unit's item list holds its industrial points, the same item whose
            ' weight Confirm checked against movecost.
            game.Data.UnitObj(unr).items.list.RemoveWeight(8, movecost, 0, 0, 0, 0, 0, True, False, True)
            'Sealed road
            Me.Helper_MakeRoad(8, 200, MapX, MapY, MapX2, MapY2, 1, False)

            str1 = "shadow/random/bg_secretary.png"
            ' The report shows a background, the leader's portrait, name and job title, and then a
            ' line with both end coordinates.
            IO_AddTemporaryPic(50, 50, 800, 200, str1, Color.White, 0)
            Helper_AddPortraitUdsCode(leader, 125, 75, 100, 140, regime, 0, "", -1, -1, False, "", "", 0, 0)
            str1 = sob
            IO_AddText(str1, 250, 80, 800, IO_ColNr.White, IO_FontNr.RegularBigger, False, False, False, False)
            str1 = JobTitle
            IO_AddText(str1, 250, 110, 800, IO_ColNr.White, IO_FontNr.Regular, False, False, False, False)
            str1 = "@" & StageName
            IO_AddText(str1, 250, 135, 800, IO_ColNr.White, IO_FontNr.Regular, False, False, False, False)

            i = 50
            y = 260
            str1 = "A sealed road between " & MapX.ToString & "," & MapY.ToString & " and " & MapX2.ToString & "," & MapY2.ToString & " has been constructed."
            IO_AddText(str1, i, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            ' Clearing the temporary values ends the use of the prediction made in Prepare.
            Me.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
        Else
            Me.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
        End If

        game.EditObj.UDSinputCounter = -1
    End Sub

    ''' <summary>
    ''' Runs after a target hex is picked in the area set up by Hardcoded_Gui_Road_Prepare. It
    ''' stores that hex as X2,Y2 and counts the steps without a road on the predicted path. It then
    ''' lists the regime's SHQs with their distance and industrial points, so the player can pick
    ''' the one that pays.
    ''' </summary>
    Public Sub Hardcoded_Gui_Road_Confirm(ByVal feedback As Integer)
        Dim libName As String
        Dim ii As Integer

        libName = "SE_Data"
        Dim SE_IO_ID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim SE_Present_ID As Integer = CheckStringlistID("SE_Present", 165, 0, 0) 'contains input from UDS
        Dim SE_PresentList As Integer = game.HandyFunctionsObj.GetStringListByID(SE_Present_ID)
        Dim SE_ZoneListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        Dim SE_ZoneID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        Dim SE_CharacterDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim SE_SHQDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim SE_TemplateDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        Dim SE_IDRef1ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))

        Dim str1 As String
        ' X2 and Y2 are stored before the walk so that Commence can read the same end point later.
        ExecKey(SE_Present_ID, "X2", game.EditObj.AreaX.ToString, "", "")
        ExecKey(SE_Present_ID, "Y2", game.EditObj.AreaY.ToString, "", "")
        Dim RoadX As Integer = CInt(Val(game.Data.StringListObj(SE_PresentList).GetData(0, "X1", 1)))
        Dim RoadY As Integer = CInt(Val(game.Data.StringListObj(SE_PresentList).GetData(0, "Y1", 1)))

        Dim List As New SimpleList
        Dim totListed As Integer
        totListed = 0
        Dim c As Integer = 0

        Dim temploc As New Coordinate
        temploc.x = game.EditObj.AreaX
        temploc.y = game.EditObj.AreaY
        temploc.onmap = True
        Dim movecost As Integer
        Dim inputA As Integer
        ' When the start hex itself is picked, no walk is done and c stays 0.
        If RoadX <> game.EditObj.AreaX Or RoadY <> game.EditObj.AreaY Then
            Do While temploc.onmap = True
                Dim parentLoc As Coordinate = game.EditObj.TempCameFrom(0).Value(temploc.x, temploc.y)
                If parentLoc.onmap = True Then
                    Dim facing As Integer = game.HandyFunctionsObj.HexFacing(temploc.x, temploc.y, 0, parentLoc.x, parentLoc.y, 0)
                    If Not game.Data.MapObj(0).HexObj(temploc.x, temploc.y).RoadType(facing - 1) > 0 Then
                        c += 1
                    End If
                    temploc = parentLoc
                End If
                If parentLoc.x = RoadX And parentLoc.y = RoadY Then
                    Exit Do
                End If
            Loop
        End If

        IO_AddClear()
        ' With c at 0 there is nothing to build, so no choice is offered and the prediction is
        ' cleared at once.
        If c > 0 Then
            movecost = 30 * c
            Dim namn, IP, ap, pos, score As Integer
            For i As Integer = 0 To game.Data.UnitCounter
                ' Only live HQ units of the current regime (PreDef -1) whose historical unit is of
                ' type SHQ are candidates.
                If game.Data.UnitObj(i).Regime = game.Data.Turn AndAlso game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).IsHQ = True Then
                    ii = game.Data.UnitObj(i).Historical
                    If game.Data.HistoricalUnitObj(ii).Type = tHistUnitType.SHQ Then
                        namn = i
                        ' IP is the predicted movement cost from the road's start hex to the SHQ's
                        ' position; hexes that cannot be reached keep a high value such as 9999.
                        IP = game.EditObj.TempValue(0).Value(game.Data.UnitObj(namn).X, game.Data.UnitObj(namn).Y)
                        ' Units without an item list get an empty one, so FindNr below always has
                        ' a list to search.
                        If IsNothing(game.Data.UnitObj(namn).items) Then
                            game.Data.UnitObj(namn).items = New ItemList
                        End If
                        'Check if we have enough industry points
                        ap = 0
                        pos = game.Data.UnitObj(namn).items.list.FindNr(8, -1, -1, -1, -1, -1)
                        If pos > -1 Then ap = game.Data.UnitObj(namn).items.list.Weight(pos)
                        score = IP
                        ' The score adds any shortfall in industrial points to the distance: IP
                        ' 120 with 60 points against a cost of 90 gives 120 + 30 = 150.
                        If ap < movecost Then score += movecost - ap
                        List.Add(i, score, IP, 0, ap, 0, 0, True, False)
                        ' totListed counts only SHQs that are reachable and can pay, and it
                        ' chooses which prompt text is shown.
                        If IP < 9999 And ap >= movecost Then totListed += 1
                    End If
                End If
            Next
            ' Entries are sorted after all SHQs are added, so the listing order follows the score.
            List.Sort()
            Dim x As Integer = 50
            Dim y As Integer = 50
            Dim width As Integer = 800
            Dim partwidth As Integer = 300
            str1 = "Constructing a new road"
            IO_AddText(str1, x, y - 40, width, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
            y += 75
            IO_AddSpacer()
            ' Counter is -1 only when the regime has no SHQ at all.
            If List.Counter = -1 Then
                str1 = "There is no SHQ in range of the selected hex. "
                IO_AddText(str1, x, y, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                y += 35
                IO_AddSpacer()
            Else
                If totListed > 0 Then
                    str1 = "Please select the SHQ that will supply the " & movecost.ToString & " industrial points needed to construct the new road."
                Else
                    str1 = "There is no SHQ that has enough industrial points (" & movecost.ToString & ") to construct the new road. "
                End If
                IO_AddText(str1, x, y, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                y += 55
                IO_AddSpacer()
                ' Every Construct and Cancel button sends its CHOICE to the event found as number
                ' 534 of SE_Present.
                inputA = CheckGetEventByLib("SE_Present", 534, 0, 0)
                For i As Integer = 0 To List.Counter
                    namn = List.Id(i)
                    IP = List.Data1(i)
                    ap = List.Data3(i)
                    x = 50
                    str1 = game.Data.UnitObj(namn).Name
                    IO_AddText(str1, x, y, partwidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    x += partwidth
                    str1 = IP.ToString & " ap"
                    IO_AddText(str1, x, y, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    x += 100
                    str1 = ap.ToString & " ind.pts"
                    IO_AddText(str1, x, y, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    x += 200
                    ' SHQs that cannot be reached within 999 or that lack the points are still
                    ' listed, but they get no Construct button.
                    If IP < 999 And ap >= movecost Then
                        IO_AddButton("Construct", x, y - 10, 150, "CHOICE", namn, 0, "Select this SHQ to construct the road", inputA, 0)
                    End If
                    y += 40
                Next
            End If
            y += 10
            IO_AddSpacer()
            x = 50
            str1 = "Or cancel any construction efforts.."
            IO_AddText(str1, x, y, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 35
            IO_AddSpacer()
            inputA = CheckGetEventByLib("SE_Present", 534, 0, 0)
            ' Cancel sends CHOICE 0, which makes Commence clear the prediction without building.
            IO_AddButton("Cancel", x, y, 150, "CHOICE", 0, 0, "Abort road construction", inputA, 0)
        Else
            ' No road is built in this case, so the prediction is released here rather than in
            ' Commence.
            Me.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
        End If
        ' These three resets end the hex area selection started by Prepare, whichever branch ran.
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaValue = -1
        game.EditObj.nextEventSlot = -1
    End Sub

    ''' <summary>
    ''' Starts the road order from the hex in TempVar(2),(3). It stores the hex and its zone and
    ''' makes a move prediction from that hex. It then marks every hex reachable within 999 as the
    ''' selectable area, so that picking one of them fires the confirm event.
    ''' </summary>
    Public Sub Hardcoded_Gui_Road_Prepare(ByVal feedback As Integer)
        Dim i, ii As Integer

        Dim libName As String = "SE_Data"
        Dim SE_IO_ID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim SE_Present_ID As Integer = CheckStringlistID("SE_Present", 165, 0, 0) 'contains input from UDS
        Dim SE_ZoneListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        Dim SE_ZoneID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        Dim SE_CharacterDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim SE_SHQDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim SE_TemplateDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        Dim SE_IDRef1ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))

        ' Reads the zone number stored in the "Zones" library variable of the start hex.
        Dim ThisZone As Integer = CInt(CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), libName, "Zones"))
        Dim RoadX As Integer = game.Data.TempVar(2)
        Dim RoadY As Integer = game.Data.TempVar(3)

        ' ZONE, X1 and Y1 are kept in SE_Present for Confirm and Commence.
        ExecKey(SE_Present_ID, "ZONE", ThisZone.ToString, "", "")
        ExecKey(SE_Present_ID, "X1", RoadX.ToString, "", "")
        ExecKey(SE_Present_ID, "Y1", RoadY.ToString, "", "")

        Dim ii2, i2 As Integer
        Dim List As New SimpleList
        Dim totListed, found As Integer
        found = 0
        totListed = 0

        ii2 = 50
        i2 = 8

        ' Fills TempValue(0) with movement costs and TempCameFrom(0) with the path back to the
        ' start hex, and Confirm and Commence both rely on them.
        Call game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, i2, 0, 200, RoadX, RoadY, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, True, 0, -1)

        ' Every hex is reset first, so a mark left by an earlier selection cannot stay; only hexes
        ' with a predicted cost under 999 get area code 1.
        For ii = 0 To game.Data.MapObj(0).MapWidth
            For i = 0 To game.Data.MapObj(0).MapHeight
                'Check if the hex is within RoadAreaA
                game.Data.MapObj(0).HexObj(ii, i).AreaCode(0) = 0
                If game.EditObj.TempValue(0).Value(ii, i) < 999 Then
                    game.Data.MapObj(0).HexObj(ii, i).AreaCode(0) = 1
                End If
            Next
        Next

        ' Selection uses area code slot 0 with value 1, matching the marks set above; event 533 of
        ' SE_Present runs next when a hex is picked.
        game.EditObj.AreaSlot = 0
        game.EditObj.AreaValue = 1
        game.EditObj.nextEventSlot = Me.CheckGetEventByLib("SE_Present", 533, 0, 0)

    End Sub

    ''' <summary>
    ''' Opens the zone founding popup for the selected hex. It stores the hex and its zone number
    ''' for the commence step, makes a move prediction from the hex and lists the regime's SHQs by
    ''' score. Each SHQ gets a button that sends its unit index as CHOICE.
    ''' </summary>
    Public Sub Hardcoded_Gui_FoundCity_Popup(ByVal feedback As Integer)
        Dim i, ii As Integer

        Dim libName As String = "SE_Data"
        Dim SE_IO_ID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim SE_Present_ID As Integer = CheckStringlistID("SE_Present", 165, 0, 0) 'contains input from UDS
        Dim SE_ZoneListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        Dim SE_ZoneID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        Dim SE_CharacterDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim SE_SHQDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim SE_TemplateDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        Dim SE_IDRef1ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))

        ' ZONE, X and Y are stored in SE_Present, and Commence_Makeshift reads X and Y back.
        Dim ZoneID As Integer = CInt(CheckLibVarHex(game.SelectX, game.SelectY, libName, "Zones"))
        Dim RoadX As Integer = game.SelectX
        Dim RoadY As Integer = game.SelectY

        ExecKey(SE_Present_ID, "ZONE", ZoneID.ToString, "", "")
        ExecKey(SE_Present_ID, "X", RoadX.ToString, "", "")
        ExecKey(SE_Present_ID, "Y", RoadY.ToString, "", "")

        Dim ii2, i2, score, pickid As Integer
        Dim namn, IP, ap, ac, hist As Integer
        Dim inputA As Integer
        Dim List As New SimpleList
        Dim totListed, found As Integer
        totListed = 0
        found = 0

        ii2 = 50
        i2 = 8

        ' The prediction starts at the selected hex, so each SHQ's TempValue below is its distance
        ' from the new zone.
        Call game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, i2, 0, 200, RoadX, RoadY, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

        For ii = 0 To game.Data.UnitCounter
            ' Same SHQ filter as in road confirmation: live HQ units of the current regime with an
            ' SHQ historical unit.
            If game.Data.UnitObj(ii).Regime = game.Data.Turn AndAlso game.Data.UnitObj(ii).PreDef = -1 AndAlso game.Data.UnitObj(ii).IsHQ = True Then
                hist = game.Data.UnitObj(ii).Historical
                If game.Data.HistoricalUnitObj(hist).Type = tHistUnitType.SHQ Then
                    namn = ii
                    IP = game.EditObj.TempValue(0).Value(game.Data.UnitObj(namn).X, game.Data.UnitObj(namn).Y)
                    If IsNothing(game.Data.UnitObj(namn).items) Then
                        game.Data.UnitObj(namn).items = New ItemList
                    End If
                    'Check if we have enough industry points
                    pickid = game.Data.UnitObj(namn).items.list.FindNr(12, -1, -1, -1, -1, -1)
                    ap = 0
                    ac = 0
                    If pickid > -1 Then ap = game.Data.UnitObj(namn).items.list.Weight(pickid)
                    pickid = game.Data.UnitObj(namn).items.list.FindNr(2, -1, -1, -1, -1, -1)
                    If pickid > -1 Then ac = game.Data.UnitObj(namn).items.list.Weight(pickid)
                    ' A shortfall of ap below 50 adds to the score, so an SHQ at distance 40
                    ' holding 30 of item 12 scores 40 + 20 = 60. found is 0 here, so the ac term
                    ' only adds when ac is negative.
                    score = IP
                    If ap < ii2 Then score += ii2 - ap
                    If ac < found Then score += found - ac
                    List.Add(ii, score, IP, ap, ac, 0, 0, True, False)
                    ' Every SHQ that passes the filter is counted, whatever its distance or items.
                    totListed += 1
                End If
            End If
        Next
        List.Sort()

        ' POPUP and BACKUPSKIP are set to 1 before the popup is built.
        Me.SetUDSKey("POPUP", 1)
        Me.SetUDSKey("BACKUPSKIP", 1)
        IO_AddClear()
        Dim x As Integer = 50
        Dim y As Integer = 50
        Dim width As Integer = 1000
        Dim partwidth As Integer = 300
        Dim str1 As String
        str1 = "Founding a new Zone"
        IO_AddText(str1, x - 2, y, width, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        y += 30
        IO_AddSpacer()
        ' An empty list means the regime has no SHQ, and then only the Cancel button is offered.
        If List.Counter = -1 Then
            str1 = "There is no SHQ in range of the selected hex. "
            IO_AddText(str1, x, y, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 35
            IO_AddSpacer()
        Else
            If totListed > 0 Then
                str1 = "Cost of making a new Zone is 5 PP." & vbCrLf & vbCrLf & "Please select the SHQ that the new Zone will report to."
            Else
                str1 = "There is no SHQ available to manage the new Zone. "
            End If
            ' Text height is added to y, so the two line breaks in the cost message push the
            ' buttons down.
            y += IO_AddTextAndReturnHeight(str1, x, y, width, IO_ColNr.Black, IO_FontNr.Regular)
            y += 25
            IO_AddSpacer()
            ' SELECT and Cancel both send their CHOICE to the event found as number 509 of
            ' SE_Present.
            inputA = CheckGetEventByLib("SE_Present", 509, 0, 0)
            For i = 0 To List.Counter
                namn = List.Id(i)
                IP = List.Data1(i)
                ap = List.Data2(i)
                ac = List.Data3(i)
                x = 50
                str1 = game.Data.UnitObj(namn).Name
                ' Every listed SHQ gets a SELECT button, whatever its distance; its unit index
                ' becomes CHOICE.
                IO_AddButton("SELECT " & str1, x, y, 500, "CHOICE", namn, 0, "Select this SHQ to create the new Zone", inputA, 0)
                y += 40
            Next
        End If

        ' Cancel sends CHOICE 0, and Commence_Makeshift then only clears the UDS input.
        inputA = CheckGetEventByLib("SE_Present", 509, 0, 0)
        IO_AddButton("Cancel", x, y, 100, "CHOICE", 0, 0, "Abort new Zone", inputA, 0)

    End Sub

End Class
