' Event actions that edit the map and its locations: they create or retype a location on a hex,
' copy, set, combine, blur and randomize per-hex AreaCode slots, show a message box, and build or
' clear each location's temporary LIS point lists. The area methods sweep every hex of map 0 with
' inclusive bounds 0..MapWidth and 0..MapHeight, while ExecChangeLocType2 works on
' game.EditObj.EventMap. The LIS methods share state in LocObj.tempLIS and LocObj.tempLISfreeAP.
' ExecSetWholeLIS first empties both through ExecClearLIS, then adds points through ExecSetLIS and
' ExecSetLISfreeAP, which create each list the first time it is needed. checkLIS and execRemoveLIS
' both build a move prediction from a location's hex before they read or remove points along a
' trajectory to a target hex.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Places, retypes or removes the secondary location (Location2) on hex x,y of the event map.
    ''' datastring can give the location a name, and any [tempstring]N[/tempstring] tokens in it are
    ''' expanded first. A loctype of -1 removes the location, and any other value either creates a
    ''' new location or converts the existing one.
    ''' </summary>
    Public Sub ExecChangeLocType2(x As Integer, y As Integer, loctype As Integer, ppl As Integer, datastring As String)
        Dim Regime As Integer
        Dim locnr As Integer
        'pops a location on hex X,Y

        Dim a As Integer
        Dim b As Integer
        Dim b1 As Integer
        Dim newstring$, vari$, tempstring$

        b = 0

        ' b does double duty here, as the loop flag and as the parsed index, and it is set back to
        ' 1 after each replacement. Expansion therefore repeats until no complete token is left,
        ' and text inserted by one replacement is scanned again. Example: "Fort
        ' [tempstring]3[/tempstring]" becomes "Fort " followed by game.Data.RealTempString(3).
        b = 1
        Do While b = 1
            b = 0
            b1 = InStr(datastring, "[tempstring]")
            If b1 > 0 Then
                a = InStr(datastring, "[/tempstring]")
                ' A closing tag must appear after the opening tag. If it does not, b stays 0 and
                ' the loop ends with the text left as it is.
                If a > b1 And a > 0 Then
                    vari$ = Mid$(datastring, b1 + Len("[tempstring]"), a - (b1 + Len("[tempstring]")))
                    b = CInt(Val(vari$))
                    tempstring = game.Data.RealTempString(b)
                    newstring$ = Left$(datastring, b1 - 1) + tempstring + Mid$(datastring, a + Len("[/tempstring]"))
                    datastring = newstring$
                    b = 1
                End If
            End If
        Loop


        Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        ' A loctype of -1 deletes the hex's Location2, if it has one, and returns without creating
        ' anything.
        If loctype = -1 Then
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location2 > -1 Then
                game.Data.RemoveLoc(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location2)
            End If
            Exit Sub
        End If
        ' There is no location yet, so one is created. All of the setup below addresses it through
        ' game.Data.LocCounter, which means it relies on AddLoc2 leaving the new location at that
        ' index.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location2 = -1 Then
            game.Data.AddLoc2(x, y, 0)
            game.Data.LocObj(game.Data.LocCounter).Type = loctype
            game.Data.LocObj(game.Data.LocCounter).People = ppl
            ' Supply-base types start full at their maximum supply and fuel, in active mode and
            ' with automode unlocked. Any other type gets zero supply and fuel and mode 0.
            If game.Data.LocTypeObj(loctype).isSupplyBase = True Then
                game.Data.LocObj(game.Data.LocCounter).supply = game.Data.LocTypeObj(loctype).maxSupply
                game.Data.LocObj(game.Data.LocCounter).fuel = game.Data.LocTypeObj(loctype).maxFuel
                game.Data.LocObj(game.Data.LocCounter).supplyBaseMode = 1 'set to active
                game.Data.LocObj(game.Data.LocCounter).supplyBaseFixed = 0 ' unlock automode
            Else
                game.Data.LocObj(game.Data.LocCounter).supply = 0
                game.Data.LocObj(game.Data.LocCounter).fuel = 0
                game.Data.LocObj(game.Data.LocCounter).supplyBaseMode = 0
                game.Data.LocObj(game.Data.LocCounter).supplyBaseFixed = 0
            End If
            game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
            ' The hex is linked to the new location before naming, so Location2 points at it even
            ' when no name is given.
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location2 = game.Data.LocCounter
            ' The name defaults to the hex's own name, and a datastring longer than one character
            ' replaces it.
            game.Data.LocObj(game.Data.LocCounter).Name = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Name
            If Len(datastring) > 1 Then
                game.Data.LocObj(game.Data.LocCounter).Name = datastring
            End If
            locnr = game.Data.LocCounter
        Else
            ' An existing location keeps its index and its name, unless datastring supplies a new
            ' name. The retyping keeps its structural damage as a fraction of the old type's
            ' maximum.
            locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location2
            ' Example: 30 of a maximum of 60 points gives 0.5, and if the new type's maximum is
            ' 100 the location gets 50. If the old type's maximum is 0, the fraction stays 1 and
            ' the location starts at full strength.
            Dim structpercent As Single = 1
            If game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).StructuralPts > 0 Then
                structpercent = game.Data.LocObj(locnr).StructuralPts / game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).StructuralPts
            End If
            ' The type is changed only after structpercent has been read from the old type.
            ' Swapping these steps would measure the damage against the new type's maximum.
            game.Data.LocObj(locnr).Type = loctype
            game.Data.LocObj(locnr).People = ppl
            game.Data.LocObj(locnr).StructuralPts = structpercent * game.Data.LocTypeObj(loctype).StructuralPts
            If game.Data.LocTypeObj(loctype).isSupplyBase = True Then
                game.Data.LocObj(locnr).supply = game.Data.LocTypeObj(loctype).maxSupply
                game.Data.LocObj(locnr).fuel = game.Data.LocTypeObj(loctype).maxFuel
                game.Data.LocObj(locnr).supplyBaseMode = 1 'set to active
                game.Data.LocObj(locnr).supplyBaseFixed = 0 ' unlock automode
            Else
                game.Data.LocObj(locnr).supply = 0
                game.Data.LocObj(locnr).fuel = 0
                game.Data.LocObj(locnr).supplyBaseMode = 0
                game.Data.LocObj(locnr).supplyBaseFixed = 0
            End If

            ' Unlike the creation branch, the name is not reset to the hex name here. A datastring
            ' of zero or one character leaves the current name untouched.
            If Len(datastring) > 1 Then
                game.Data.LocObj(locnr).Name = datastring
            End If
        End If

    End Sub
    ''' <summary>
    ''' Stores cue in game.EditObj.interfaceCue. Cue 1 also clears game.Data.MasterFile, and cue 2
    ''' also disposes the minimap. No other cue value has any side effect here.
    ''' </summary>
    Public Sub ExecSetInterfaceCue(cue As Integer, y As Integer, pts As Integer, percentAp As Integer, datastring As String)
        game.EditObj.interfaceCue = cue
        If cue = 1 Then
            game.Data.MasterFile = ""
        End If
        If cue = 2 Then
            ' The minimap is disposed and then set to Nothing, so no reference to the disposed
            ' object remains. The check makes a repeated cue 2 harmless.
            If Not IsNothing(game.EditObj.MiniMap) Then
                game.EditObj.MiniMap.Dispose()
                game.EditObj.MiniMap = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies the value of a hex-type library variable into AreaCode(slot) of every hex on map 0.
    ''' The variable is found by library name and variable name, compared trimmed and
    ''' case-insensitively.
    ''' </summary>
    Public Sub ExecCopyHextoArea(libName As String, varName As String, slot As Integer, percentAp As Integer, datastring As String)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        'copies a hexvar to an areaCode
        For a = 0 To game.Data.LibVarCounter
            ' Library variables that have no library slot, or that are not of hex type, are
            ' skipped. If nothing matches, the area slot is left unchanged.
            If game.Data.LibVarObj(a).libId.libSlot > -1 And game.Data.LibVarObj(a).type = NewEnums.LibVarType.Hex Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(a).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(a).name)) = Trim(LCase(varName)) Then
                        ' The copy runs once for each matching variable, so if several variables
                        ' match, the last one in LibVarObj order decides the final value.
                        For b = 0 To game.Data.MapObj(0).MapWidth
                            For c = 0 To game.Data.MapObj(0).MapHeight
                                d = game.Data.MapObj(0).HexObj(b, c).GetHexLibVarValue(a)
                                game.Data.MapObj(0).HexObj(b, c).AreaCode(slot) = d
                            Next
                        Next
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Copies AreaCode(fromSlot) to AreaCode(tooSlot) hex by hex over the whole of map 0. If the
    ''' two slots are the same, nothing changes.
    ''' </summary>
    Public Sub ExecCopyAreaToArea(fromSlot As Integer, tooSlot As Integer, dat3 As Integer, percentAp As Integer, datastring As String)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                c = game.Data.MapObj(0).HexObj(a, b).AreaCode(fromSlot)
                game.Data.MapObj(0).HexObj(a, b).AreaCode(tooSlot) = c
            Next
        Next
    End Sub
    ''' <summary>
    ''' Writes tval1 into AreaCode(slot). When slot2 is negative this happens in every hex.
    ''' Otherwise it happens only in hexes whose AreaCode(slot2) equals tval2, for example slot2 = 4
    ''' and tval2 = 1 limits the write to hexes marked 1 in slot 4.
    ''' </summary>
    Public Sub ExecAreaSet(slot As Integer, tval1 As Integer, slot2 As Integer, tval2 As Integer, datastring As String) 
        Dim a As Integer
        Dim b As Integer
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                If slot2 < 0 Then
                    game.Data.MapObj(0).HexObj(a, b).AreaCode(slot) = tval1
                Else
                    If game.Data.MapObj(0).HexObj(a, b).AreaCode(slot2) = tval2 Then
                        game.Data.MapObj(0).HexObj(a, b).AreaCode(slot) = tval1
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Merges AreaCode(source) into AreaCode(target) on every hex of map 0, scaled by percent. Mode
    ''' 1 keeps the larger value, mode 2 moves the target toward the average, and mode 3 adds. Any
    ''' other mode changes nothing.
    ''' </summary>
    Public Sub ExecAreaJoin(target As Integer, source As Integer, mode As Integer, percent As Integer, datastring As String) 
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim e As Integer
        Dim d As Integer
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                c = game.Data.MapObj(0).HexObj(a, b).AreaCode(target)
                e = game.Data.MapObj(0).HexObj(a, b).AreaCode(source)
                If mode = 1 Then 'maximum
                    ' The result of the / division is a Double, and storing it in the Integer d
                    ' rounds to the nearest integer, with halves going to the even one. Example: e
                    ' = 50 and percent = 75 gives 37.5, which is stored as 38. The target is
                    ' replaced only if the scaled source is larger.
                    d = e * percent / 100
                    If d > c Then
                        game.Data.MapObj(0).HexObj(a, b).AreaCode(target) = d
                    End If
                Else
                    If mode = 2 Then 'average change
                        ' d is the step from c to the rounded midpoint, and it is then scaled by
                        ' percent. Example: c = 10, e = 21 gives a midpoint of 15.5, rounded to
                        ' 16, so d = 6. With percent = 50 the step becomes 3 and the target ends
                        ' at 13.
                        d = CInt(((c + e) / 2)) - c
                        d = d * percent / 100
                        game.Data.MapObj(0).HexObj(a, b).AreaCode(target) += d
                    Else 'add
                        If mode = 3 Then
                            d = e * percent / 100
                            game.Data.MapObj(0).HexObj(a, b).AreaCode(target) += d
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Shows messy in a modal message box with a fixed title and waits for the user to close it.
    ''' The result is read into resp and not used further.
    ''' </summary>
    Public Sub ExecPopup(messy As String, dist As Integer, percent As Integer, mode As Integer, datastring As String)
        Dim resp As Integer
        resp = MsgBox(messy, , "Shadow Empire : Planetary Conquest")
    End Sub
    ''' <summary>
    ''' Smooths AreaCode(target) on map 0 over dist passes. Each pass averages every hex over the
    ''' hexes within distance 1 of it. Mode 1 blends that average with the hex's own value by
    ''' percent, and mode 2 does the same blend but only ever raises the value. Any other mode
    ''' leaves the map unchanged.
    ''' </summary>
    Public Sub ExecAreaBlur(target As Integer, dist As Integer, percent As Integer, mode As Integer, datastring As String)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim e As Integer
        Dim f As Integer
        Dim g As Integer
        Dim h As Integer
        Dim areacounter As Integer = 0

        ' A scratch copy of the layer is needed so that each pass reads only the values from
        ' before that pass. Without it, hexes processed later would average already blurred
        ' neighbours.
        Dim myMap(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer

        ' percent is clamped to 0..100, so the blend weights percent and 100 - percent can never
        ' go negative.
        If percent > 100 Then
            percent = 100
        End If
        If percent < 0 Then
            percent = 0
        End If

        ' g stays 1, so a larger dist means more passes of radius 1, not a wider radius. A dist of
        ' 0 or less runs no passes.
        For h = 1 To dist
            g = 1
            For a = 0 To game.Data.MapObj(0).MapWidth
                For b = 0 To game.Data.MapObj(0).MapHeight
                    myMap(a, b) = game.Data.MapObj(0).HexObj(a, b).AreaCode(target)
                Next
            Next

            For a = 0 To game.Data.MapObj(0).MapWidth
                For b = 0 To game.Data.MapObj(0).MapHeight
                    l = game.Data.MapObj(0).HexObj(a, b).AreaCode(target)
                    ' The square c..d by e..f around the hex is clipped to the map edges. Hexes at
                    ' the border therefore average over fewer neighbours.
                    c = a - g
                    e = b - g
                    d = a + g
                    f = b + g
                    If c < 0 Then
                        c = 0
                    End If
                    If e < 0 Then
                        e = 0
                    End If
                    If d > game.Data.MapObj(0).MapWidth Then
                        d = game.Data.MapObj(0).MapWidth
                    End If
                    If f > game.Data.MapObj(0).MapHeight Then
                        f = game.Data.MapObj(0).MapHeight
                    End If

                    areacounter = 0
                    Dim totalpoints As Integer = 0
                    For i = c To d
                        For j = e To f
                            ' Only hexes that game.HandyFunctionsObj.Distance reports as within g
                            ' are counted, and the centre hex itself is one of them.
                            If game.HandyFunctionsObj.Distance(a, b, 0, i, j, 0, g) <= g Then
                                totalpoints += game.Data.MapObj(0).HexObj(i, j).AreaCode(target)
                                areacounter += 1
                            End If
                        Next
                    Next

                    ' A neighbourhood whose sum is zero or negative leaves the hex's value
                    ' unchanged, including when every hex around it is zero.
                    If areacounter > 0 And totalpoints > 0 Then
                        totalpoints = CInt(totalpoints / areacounter)
                        If mode = 1 Then ' soft blur
                            ' Example: own value l = 10, neighbourhood average 40 and percent = 50
                            ' give 20 + 5 = 25.
                            totalpoints = CInt(totalpoints * percent / 100) + CInt(l * (100 - percent) / 100)
                            myMap(a, b) = totalpoints
                        Else
                            If mode = 2 Then ' max blur
                                totalpoints = CInt(totalpoints * percent / 100) + CInt(l * (100 - percent) / 100)
                                ' myMap(a,b) still holds the hex's value from the start of the
                                ' pass, so max blur only raises values. With the numbers above, 25
                                ' replaces 10, but a hex at 30 would stay at 30.
                                If totalpoints > myMap(a, b) Then
                                    myMap(a, b) = totalpoints
                                End If
                            End If
                        End If
                    End If

                Next
            Next

            ' Results are written back only after the whole pass, which keeps every pass
            ' symmetric.
            For a = 0 To game.Data.MapObj(0).MapWidth
                For b = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(a, b).AreaCode(target) = myMap(a, b)
                Next
            Next

        Next

    End Sub
    ''' <summary>
    ''' Adds a random offset from RandyNumber.Next(maxNegative, maxPositive) to AreaCode(areaNr).
    ''' This happens only in hexes whose current value is at least onlyAboveVal, and each hex draws
    ''' its own offset.
    ''' </summary>
    Public Sub ExecAreaRandomize(areaNr As Integer, maxNegative As Integer, maxPositive As Integer, onlyAboveVal As Integer, datastring As String)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(a, b).AreaCode(areaNr) >= onlyAboveVal Then
                    c = RandyNumber.Next(maxNegative, maxPositive)
                    game.Data.MapObj(0).HexObj(a, b).AreaCode(areaNr) += c
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the lowest points found along the trajectory from location locnr's hex to tx,ty,
    ''' using a move prediction built from that hex. A negative locnr returns 0 without reading any
    ''' location.
    ''' </summary>
    Function checkLIS(locnr As Integer, tx As Integer, ty As Integer, dat4 As Integer) As Integer
        If Not locnr >= 0 Then
            Return 0
        End If
        Dim x As Integer = game.Data.LocObj(locnr).X
        Dim y As Integer = game.Data.LocObj(locnr).Y

        ' The prediction is built from the location's hex right before the trajectory query, in
        ' the same call sequence that execRemoveLIS uses.
        game.HandyFunctionsObj.MakeMovePredictionLIS(x, y, 0, -1, False, False, False, 0, 999, False, False, False, -1)
        Dim points As Integer = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(tx, ty, x, y, False, 0, 1)
        Return points
    End Function

    ''' <summary>
    ''' Removes up to pts points along the trajectory from location locnr's hex to tx,ty, and then
    ''' refreshes the network. A negative locnr does nothing.
    ''' </summary>
    Public Sub execRemoveLIS(locnr As Integer, tx As Integer, ty As Integer, pts As Integer, datastring As String)
        If Not locnr >= 0 Then
            Exit Sub
        End If
        Dim x As Integer = game.Data.LocObj(locnr).X
        Dim y As Integer = game.Data.LocObj(locnr).Y

        game.HandyFunctionsObj.MakeMovePredictionLIS(x, y, 0, -1, False, False, False, 0, 999, False, False, False, -1)
        Dim points As Integer = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(tx, ty, x, y, False, 0, 1)
        ' pts is capped at the lowest points available on the trajectory. Example: asking for 500
        ' when the lowest is 200 removes 200.
        If pts > points Then
            pts = points
        End If
        ' When the trajectory has no points, nothing is removed and the network is not refreshed.
        If points > 0 Then
            game.ProcessingObj.LIS_RemovePointsFromTrajectory(tx, ty, pts, -1, 1, 1)
            game.ProcessingObj.LIS_SetNetwork(True)
        End If
        Exit Sub



    End Sub
    ''' <summary>
    ''' Sets tempLIS and tempLISfreeAP to Nothing for every location from index 0 to LocCounter.
    ''' ExecSetLIS and ExecSetLISfreeAP create the lists again the next time they add points.
    ''' </summary>
    Public Sub ExecClearLIS(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
        Dim i As Integer
        For i = 0 To game.Data.LocCounter
            game.Data.LocObj(i).tempLIS = Nothing
            game.Data.LocObj(i).tempLISfreeAP = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds every location's temporary LIS lists for the regime whose turn it is. Each zone row
    ''' owned by that regime passes its pooled truck and maglev values to its hub location and then
    ''' zeroes the pool. If the asset library is at version 2 or higher, each location hex in the
    ''' zone also passes on and zeroes its own hex variables, and hexes outside the zone held by no
    ''' regime, or by a regime whose flag is not 1, have all their current and previous values
    ''' zeroed.
    ''' </summary>
    Public Sub ExecSetWholeLIS(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
        ' The lists are cleared first because ExecSetLIS and ExecSetLISfreeAP add to existing
        ' entries. Skipping this would stack this call's points onto those from earlier runs.
        ExecClearLIS(0, 0, 0, 0, "")
        Dim i, b As Integer
        Dim resstring As String = "SE_Data"
        Dim a, locnr As Integer
        Dim truckPoints, truckFreeAP, airbasePoints, maglevPoints, maglevFreeap As Integer
        Dim truckPointsVar, truckFreeAPVar, airbasePointsVar, maglevPointsVar, maglevFreeAPVar As Integer
        Dim prevTruckPoints, prevTruckFreeAP, prevAirbasePoints, prevMaglevPoints, prevMaglevFreeAP As Integer
        Dim act As Integer
        Dim locid As Integer
        Dim assetlib As Integer

        Dim slot123 As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(resstring, 123, 0, 0))))
        Dim truckslot As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(resstring, 160, 0, 0))))
        Dim lislot As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(resstring, 148, 0, 0))))
        Dim regslot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(resstring, 210, 0, 0))
        Dim nr, switch As Integer
        Dim slot143 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(resstring, 143, 0, 0))

        ' regimecon is indexed by regime index. Each entry is the value in column 1 of the row
        ' keyed by that regime's id, and it is later compared with 1 to decide whether a hex's
        ' stored values survive.
        Dim regimecon(game.Data.RegimeCounter + 5) As Integer
        For a = 0 To game.Data.RegimeCounter
            i = game.Data.RegimeObj(a).id
            b = CInt(Val(game.Data.StringListObj(slot143).GetData(0, i, 1)))
            regimecon(a) = b
        Next

        ' The zone value of every hex is copied into an AIMatrix so the per-hex loop below can
        ' compare it against each row's zone id.
        Dim zonelibvar As Integer = game.Data.FindLibVar("zones", resstring)
        Dim myAIZoneMap As New AIMatrix(game.DC2AIObj)
        Dim tempp As Integer
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                tempp = game.Data.MapObj(0).HexObj(a, b).GetHexLibVarValue(zonelibvar)
                myAIZoneMap.Value(a, b) = tempp
            Next
        Next
        truckPointsVar = game.Data.FindLibVar("truckPoints", resstring)
        truckFreeAPVar = game.Data.FindLibVar("truckFreeAp", resstring)
        airbasePointsVar = game.Data.FindLibVar("airbasePoints", resstring)
        maglevPointsVar = game.Data.FindLibVar("maglevPoints", resstring)
        maglevFreeAPVar = game.Data.FindLibVar("maglevFreeAp", resstring)
        prevTruckPoints = game.Data.FindLibVar("prevTruckPoints", resstring)
        prevTruckFreeAP = game.Data.FindLibVar("prevTruckFreeAp", resstring)
        prevMaglevPoints = game.Data.FindLibVar("prevMaglevPoints", resstring)
        prevMaglevFreeAP = game.Data.FindLibVar("prevMaglevFreeAp", resstring)
        prevAirbasePoints = game.Data.FindLibVar("prevAirbasePoints", resstring)

        Dim maxaicon = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(resstring, 156, 0, 0))
        Dim activemain As Boolean = False
        ' activemain becomes True only on an AI turn where the looked-up setting is positive. It
        ' turns off the fixed bonuses added below.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            nr = CInt(Val(game.Data.StringListObj(maxaicon).GetData(0, 78, 2)))
            If nr > 0 Then
                activemain = True
            End If
        End If

        ' Each row gives the zone id in column 0, the hub location id in column 6, and the owning
        ' regime id in column 8.
        For a = 0 To game.Data.StringListObj(slot123).Length
            act = CInt(Val(game.Data.StringListObj(slot123).Data(a, 0)))
            locid = CInt(Val(game.Data.StringListObj(slot123).Data(a, 6)))
            switch = CInt(Val(game.Data.StringListObj(slot123).Data(a, 8)))
            If locid > 0 Then
                nr = game.HandyFunctionsObj.GetLocationByID(locid)
                ' A hub id that no longer resolves to a location is written back as "0" and
                ' treated as having no hub in this and every later call.
                If nr = -1 Then
                    locid = -1
                    game.Data.StringListObj(slot123).Data(a, 6) = "0"   'clear the target to the dead node '19may09
                End If
            End If

            If locid > 0 Then
                ' Only rows owned by the regime whose turn it is are processed.
                If switch = game.Data.RegimeObj(game.Data.Turn).id Then
                    nr = game.HandyFunctionsObj.GetLocationByID(locid)
                    ' The pooled truck and maglev points and free AP are read from the row keyed
                    ' by this zone id.
                    truckPoints = CInt(Val(game.Data.StringListObj(truckslot).GetData2(0, act, 1, "truckPoints", 2)))
                    truckFreeAP = CInt(Val(game.Data.StringListObj(truckslot).GetData2(0, act, 1, "truckFreeAp", 2)))
                    maglevPoints = CInt(Val(game.Data.StringListObj(truckslot).GetData2(0, act, 1, "maglevPoints", 2)))
                    maglevFreeap = CInt(Val(game.Data.StringListObj(truckslot).GetData2(0, act, 1, "maglevFreeAp", 2)))

                    If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                        ' On an AI turn without activemain, the hub's pooled truck values are
                        ' replaced by its hex's own variables plus 150000 points and 1000 free AP,
                        ' and those hex variables are zeroed. Example: a hex value of 200 yields
                        ' 150200.
                        If activemain = False Then
                            Dim x1 = game.Data.LocObj(nr).X
                            Dim y1 = game.Data.LocObj(nr).Y
                            Dim varnr As Integer = truckPointsVar
                            truckPoints = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(varnr)
                            truckPoints += 150000
                            If truckPoints > 0 Then
                                game.Data.MapObj(0).HexObj(x1, y1).SetHexLibVarValue(varnr, 0)
                            End If

                            varnr = truckFreeAPVar
                            truckFreeAP = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(varnr)
                            truckFreeAP += 1000
                            If truckFreeAP > 0 Then
                                game.Data.MapObj(0).HexObj(x1, y1).SetHexLibVarValue(varnr, 0)
                            End If

                        End If
                    End If

                    ' The caller uses transport id 1 for the truck values and 2 for the maglev
                    ' values. Target -1 marks an entry with no specific target.
                    ExecSetLIS(nr, 1, -1, truckPoints, "")
                    ExecSetLISfreeAP(nr, 1, -1, truckFreeAP, "")
                    ExecSetLIS(nr, 2, -1, maglevPoints, "")
                    ExecSetLISfreeAP(nr, 2, -1, maglevFreeap, "")
                    truckPoints = 0
                    truckFreeAP = 0
                    maglevPoints = 0
                    maglevFreeap = 0
                    ' The pool is zeroed after it is handed out, so a second call in the same turn
                    ' would not pass on the same points again.
                    game.Data.StringListObj(truckslot).SetData2(0, act, 1, "truckPoints", 2, truckPoints)
                    game.Data.StringListObj(truckslot).SetData2(0, act, 1, "truckFreeAp", 2, truckFreeAP)
                    game.Data.StringListObj(truckslot).SetData2(0, act, 1, "maglevPoints", 2, maglevPoints)
                    game.Data.StringListObj(truckslot).SetData2(0, act, 1, "maglevFreeAp", 2, maglevFreeap)

                    assetlib = game.Data.FindLibrary("SE_Asset")

                    If assetlib > -1 Then
                        ' The per-hex transfer runs only when the asset library exists and its
                        ' version is at least 2. It repeats for every processed row, so each zone
                        ' costs one full sweep of the map.
                        If Not game.Data.LibraryObj(assetlib).version < 2 Then
                            For x As Integer = 0 To game.Data.MapObj(0).MapWidth
                                For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                                    locnr = game.Data.MapObj(0).HexObj(x, y).Location
                                    ' Uses the hex's primary Location, not Location2. Only hexes
                                    ' in this row's zone that have a location receive points.
                                    If myAIZoneMap.Value(x, y) = act And locnr > -1 Then
                                        Dim varnr As Integer = truckPointsVar
                                        truckPoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                        If game.Data.RegimeObj(game.Data.Turn).AI = True And activemain = False Then
                                            truckPoints += 150000
                                        End If
                                        ' Each hex variable is zeroed only when its value is
                                        ' positive, so zero and negative values stay stored. In
                                        ' the AI case the positive check comes after the bonus, so
                                        ' values down to -149999 also get zeroed.
                                        If truckPoints > 0 Then
                                            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                        End If

                                        varnr = truckFreeAPVar
                                        truckFreeAP = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                        If game.Data.RegimeObj(game.Data.Turn).AI = True And activemain = False Then
                                            truckFreeAP += 1000
                                        End If
                                        If truckFreeAP > 0 Then
                                            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                        End If

                                        varnr = maglevPointsVar
                                        maglevPoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                        If maglevPoints > 0 Then
                                            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                        End If

                                        varnr = maglevFreeAPVar
                                        maglevFreeap = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                        If maglevFreeap > 0 Then
                                            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                        End If

                                        varnr = airbasePointsVar
                                        airbasePoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                        If airbasePoints > 0 Then
                                            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                        End If

                                        ' Points are added to whatever the location's lists
                                        ' already hold, so a hub hex that is also in its zone
                                        ' receives both the pooled values and its hex values.
                                        ExecSetLIS(locnr, 1, -1, truckPoints, "")
                                        ExecSetLISfreeAP(locnr, 1, -1, truckFreeAP, "")
                                        ExecSetLIS(locnr, 2, -1, maglevPoints, "")
                                        ExecSetLISfreeAP(locnr, 2, -1, maglevFreeap, "")

                                    Else

                                        ' switch is reused here as a flag. It is set for hexes
                                        ' held by no regime, or by a regime whose regimecon entry
                                        ' is not 1.
                                        switch = 0
                                        If game.Data.MapObj(0).HexObj(x, y).Regime = -1 Then
                                            switch = 1
                                        Else
                                            If regimecon(game.Data.MapObj(0).HexObj(x, y).Regime) <> 1 Then
                                                switch = 1
                                            End If
                                        End If
                                        If switch = 1 Then
                                            Dim varnr As Integer = truckPointsVar
                                            truckPoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If truckPoints > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            varnr = truckFreeAPVar
                                            truckFreeAP = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If truckFreeAP > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            varnr = maglevPointsVar
                                            maglevPoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If maglevPoints > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            varnr = maglevFreeAPVar
                                            maglevFreeap = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If maglevFreeap > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            varnr = airbasePointsVar
                                            airbasePoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If airbasePoints > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            ' For flagged hexes the previous-turn variables are
                                            ' zeroed as well as the current ones.
                                            varnr = prevTruckPoints
                                            truckPoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If truckPoints > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            varnr = prevTruckFreeAP
                                            truckFreeAP = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If truckFreeAP > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            varnr = prevMaglevPoints
                                            maglevPoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If maglevPoints > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            varnr = prevMaglevFreeAP
                                            maglevFreeap = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If maglevFreeap > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If

                                            varnr = prevAirbasePoints
                                            airbasePoints = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varnr)
                                            If airbasePoints > 0 Then
                                                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(varnr, 0)
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If

            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds pts to location locnr's tempLIS entry for the pair (transId, targetId), creating the
    ''' list and the entry as needed. Example: two calls for transport 1 with 100 and 50 leave a
    ''' single entry of 150.
    ''' </summary>
    Public Sub ExecSetLIS(locnr As Integer, transId As Integer, targetId As Integer, pts As Integer, datastring As String)
        Dim a As Integer
        If IsNothing(game.Data.LocObj(locnr).tempLIS) = True Then
            game.Data.LocObj(locnr).tempLIS = New SimpleList
        End If
        ' FindNr returns -1 when no entry matches the pair. In that case a new entry is added with
        ' pts as its weight, and otherwise the existing weight is increased.
        a = game.Data.LocObj(locnr).tempLIS.FindNr(transId, targetId)
        If a = -1 Then
            game.Data.LocObj(locnr).tempLIS.Add(transId, pts, targetId)
        Else
            game.Data.LocObj(locnr).tempLIS.Weight(a) += pts
        End If
    End Sub
    ''' <summary>
    ''' Works the same way as ExecSetLIS, but on the separate tempLISfreeAP list, so points and free
    ''' AP accumulate independently.
    ''' </summary>
    Public Sub ExecSetLISfreeAP(locnr As Integer, transId As Integer, targetId As Integer, pts As Integer, datastring As String)
        Dim a As Integer
        If IsNothing(game.Data.LocObj(locnr).tempLISfreeAP) = True Then
            game.Data.LocObj(locnr).tempLISfreeAP = New SimpleList
        End If
        a = game.Data.LocObj(locnr).tempLISfreeAP.FindNr(transId, targetId)
        If a = -1 Then
            game.Data.LocObj(locnr).tempLISfreeAP.Add(transId, pts, targetId)
        Else
            game.Data.LocObj(locnr).tempLISfreeAP.Weight(a) += pts
        End If
    End Sub
    ''' <summary>
    ''' Sets location locnr's HQ to unitnr and changes nothing else.
    ''' </summary>
    Public Sub ExecLocationHQ(locnr As Integer, unitnr As Integer, slot2 As Integer, tminval2 As Integer, datastring As String)
        game.Data.LocObj(locnr).HQ = unitnr
    End Sub
End Class
