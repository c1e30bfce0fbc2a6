' Picks event picture numbers for presentation screens and measures how far a map hex lies from
' the nearest city or owned zone. GetEventPicSlotFor turns an item number, a zone key or a regime
' key, in that order of priority, into a picture number and looks it up in the SE_Present library.
' The two distance helpers read zone and location tables from the SE_Data string lists and the
' ownZoneFlag hex variable, and both use 9999 to mean nothing qualifying was found. The makeshift
' variant also returns 9999 when too few hexes end up marked after spreading from the spot over a
' land mask.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Checks its arguments in a fixed order: a positive itemId wins, else a non-empty zoneKey,
    ''' else a non-empty regimeKey, else the generic picture 104. Every branch maps a FindEventPic
    ''' result of -1 to 0, so callers get 0 rather than -1 for a missing picture.
    ''' </summary>
    Public Function GetEventPicSlotFor(ByVal itemId As Integer, ByVal zoneKey As String, ByVal regimeKey As String) As Integer
        Dim b As Integer
        Dim res As Integer
        ' The index is the item number. Slots 6 and 11 are never filled and stay 0, so those item
        ' numbers return 0. The whole table is looked up on every call, even when itemId is not
        ' used.
        Dim pArr(22) As Integer

        pArr(1) = game.Data.FindEventPic("", 77, "SE_Present") 'Micro
        pArr(2) = game.Data.FindEventPic("", 78, "SE_Present") 'detector
        pArr(3) = game.Data.FindEventPic("", 79, "SE_Present") 'space
        pArr(4) = game.Data.FindEventPic("", 114, "SE_Present") 'BScherer
        pArr(5) = game.Data.FindEventPic("", 80, "SE_Present") 'farmer
        pArr(7) = game.Data.FindEventPic("", 81, "SE_Present") 'tokamak
        pArr(8) = game.Data.FindEventPic("", 82, "SE_Present") 'corp
        pArr(9) = game.Data.FindEventPic("", 83, "SE_Present") 'transp
        pArr(10) = game.Data.FindEventPic("", 84, "SE_Present") 'AI
        pArr(12) = game.Data.FindEventPic("", 85, "SE_Present") 'mag
        pArr(13) = game.Data.FindEventPic("", 86, "SE_Present") 'laser
        pArr(14) = game.Data.FindEventPic("", 113, "SE_Present") 'nano
        pArr(15) = game.Data.FindEventPic("", 87, "SE_Present") 'robo
        pArr(16) = game.Data.FindEventPic("", 88, "SE_Present") 'pol
        pArr(17) = game.Data.FindEventPic("", 89, "SE_Present") 'laser
        pArr(18) = game.Data.FindEventPic("", 90, "SE_Present") 'res
        pArr(19) = game.Data.FindEventPic("", 91, "SE_Present") 'conrete
        pArr(20) = game.Data.FindEventPic("", 92, "SE_Present") 'frame
        pArr(21) = game.Data.FindEventPic("", 115, "SE_Present") 'fermentor
        pArr(22) = game.Data.FindEventPic("", 93, "SE_Present") 'tourist


        ' itemId must be 1 to 22 to index the table. For example, itemId 5 returns the picture for
        ' number 80, or 0 if the library has none.
        If itemId > 0 Then
            res = pArr(itemId)
            If res = -1 Then res = 0
            GetEventPicSlotFor = res
            Exit Function
        End If

        ' Keys compare case-insensitively, so "PopPoints" matches "poppoints". An unknown key
        ' falls through to picture 104.
        If zoneKey.Length > 0 Then
            b = 0
            If LCase(zoneKey) = "workerpoints" Then b = 94
            If LCase(zoneKey) = "poppoints" Then b = 95
            If LCase(zoneKey) = "popcredits" Then b = 99
            If LCase(zoneKey) = "privatefood" Then b = 100
            If LCase(zoneKey) = "truckfreeap" Then b = 101
            If LCase(zoneKey) = "truckpoints" Then b = 102
            If LCase(zoneKey) = "qol_health" Then b = 105
            If LCase(zoneKey) = "qol_security" Then b = 106
            If LCase(zoneKey) = "qol_entertainment" Then b = 107
            If LCase(zoneKey) = "qol_education" Then b = 108

            ' These extra keys are recognised only when Designer parses to 1 or more. Otherwise
            ' "privateoil", for example, gets the default 104. maglevfreeap shares picture 101
            ' with truckfreeap.
            If CInt(Val(game.Data.Designer)) >= 1 Then
                If LCase(zoneKey) = "logistical extension" Then b = 117
                If LCase(zoneKey) = "maglevpoints" Then b = 121
                If LCase(zoneKey) = "maglevfreeap" Then b = 101
                If LCase(zoneKey) = "privatemetal" Then b = 118
                If LCase(zoneKey) = "privatewater" Then b = 119
                If LCase(zoneKey) = "privateoil" Then b = 120

                If LCase(zoneKey) = "pophapiness" Then b = 122
            End If

            If b = 0 Then b = 104
            res = game.Data.FindEventPic("", b, "SE_Present")
            If res = -1 Then res = 0
            GetEventPicSlotFor = res
            Exit Function
        End If
        ' An unrecognised regime key falls back to picture 103, not 104.
        If regimeKey.Length > 0 Then
            b = 0
            If LCase(regimeKey) = "virtus" Then b = 125
            If LCase(regimeKey) = "pp" Then b = 96
            If LCase(regimeKey) = "fp" Then b = 110
            If LCase(regimeKey) = "bp" Then b = 97
            If LCase(regimeKey) = "credits" Then b = 98
            If b = 0 Then b = 103
            res = game.Data.FindEventPic("", b, "SE_Present")
            If res = -1 Then res = 0
            GetEventPicSlotFor = res
            Exit Function
        End If

        ' Reached only when itemId is 0 or less and both keys are empty.
        res = game.Data.FindEventPic("", 104, "SE_Present")
        If res = -1 Then res = 0
        GetEventPicSlotFor = res
    End Function

    ''' <summary>
    ''' Returns the smaller of a zone-based estimate and the distance to the nearest hex within 9
    ''' columns and rows that carries ownZoneFlag. The zone estimate checks the hex's own zone and
    ''' each neighbour slot from helper_GetZoneNeighbourSlots. It uses a zone's city location when
    ''' the location list marks it as a city, and before round 1 it uses the zone's stored
    ''' coordinates instead.
    ''' </summary>
    Function Helper_GetClosestOtherCity(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim zoneId As Integer = CInt(CheckLibVarHex(x, y, "SE_Data", "Zones"))
        Dim i As Integer
        Dim x2 As Integer
        Dim y2 As Integer
        Dim bestDistance As Integer
        Dim dist As Integer
        Dim slotID As Integer
        Dim locId As Integer
        Dim cityLocId As Integer
        Dim zoneStringlist As Integer
        Dim locationStringlist As Integer
        Dim aCityStringlist As Integer
        Dim mySimpleList1 As SimpleList
        Dim hasCity As Integer
        Dim neighId As Integer

        ' 9999 survives only when the hex has no zone and no flagged hex lies in the scan box.
        Helper_GetClosestOtherCity = 9999

        bestDistance = 9999
        If zoneId > 0 Then
            zoneStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
            locationStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
            aCityStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 157, 0, 0))

            ' With a zone, the zone estimate is capped at 99. A zone whose candidates all lie
            ' farther away returns 99 unless a flagged hex is closer.
            bestDistance = 99

            mySimpleList1 = helper_GetZoneNeighbourSlots(zoneId)

            ' Columns 10 and 11 hold the zone's stored coordinates and column 6 its city location
            ' ID. The coordinates are used only when no city location qualifies.
            x2 = CInt(Val(game.Data.StringListObj(zoneStringlist).GetData(0, zoneId, 10)))
            y2 = CInt(Val(game.Data.StringListObj(zoneStringlist).GetData(0, zoneId, 11)))
            cityLocId = CInt(Val(game.Data.StringListObj(zoneStringlist).GetData(0, zoneId, 6)))
            locId = -1

            If cityLocId > 0 Then
                locId = game.HandyFunctionsObj.GetLocationByID(cityLocId)
                If locId > -1 Then
                    ' Reads the location list's "city" entry for this zone. A value of 0 or less
                    ' drops the location, so the zone counts as having no city.
                    hasCity = CInt(Val(game.Data.StringListObj(locationStringlist).GetData2(0, zoneId, 1, "city", 2)))
                    If hasCity > 0 Then
                        x2 = game.Data.LocObj(locId).X
                        y2 = game.Data.LocObj(locId).Y
                        dist = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2)
                        If dist < bestDistance Then bestDistance = dist
                    Else
                        locId = -1
                    End If
                End If
            End If

            ' This fallback applies only during setup, when Round is below 1: the stored
            ' coordinates stand in for a missing city. After that, a zone without a city adds
            ' nothing.
            If locId = -1 Then
                If game.Data.Round < 1 Then
                    dist = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2)
                    If dist < bestDistance Then bestDistance = dist
                End If
            End If

            For i = 0 To mySimpleList1.Counter
                ' Neighbour rows are read by the slot index held in mySimpleList1. Column 0 gives
                ' the zone ID used for the city check.
                neighId = CInt(Val(game.Data.StringListObj(zoneStringlist).Data(mySimpleList1.Id(i), 0)))
                x2 = CInt(Val(game.Data.StringListObj(zoneStringlist).Data(mySimpleList1.Id(i), 10)))
                y2 = CInt(Val(game.Data.StringListObj(zoneStringlist).Data(mySimpleList1.Id(i), 11)))
                cityLocId = CInt(Val(game.Data.StringListObj(zoneStringlist).Data(mySimpleList1.Id(i), 6)))


                locId = -1
                If cityLocId > 0 Then
                    locId = game.HandyFunctionsObj.GetLocationByID(cityLocId)

                    If locId > -1 Then
                        hasCity = CInt(Val(game.Data.StringListObj(locationStringlist).GetData2(0, neighId, 1, "city", 2)))
                        If hasCity > 0 Then
                            x2 = game.Data.LocObj(locId).X
                            y2 = game.Data.LocObj(locId).Y

                            dist = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2)
                            If dist < bestDistance Then bestDistance = dist
                        Else
                            locId = -1
                        End If
                    End If
                End If

                If locId = -1 Then
                    If game.Data.Round < 1 Then
                        dist = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2)
                        If dist < bestDistance Then bestDistance = dist
                    End If
                End If
            Next
            Helper_GetClosestOtherCity = bestDistance
        Else
            Helper_GetClosestOtherCity = 9999
        End If


        ' Second pass over a 19 by 19 box with no horizontal wrapping. It can lower the result but
        ' never raise it. Example: a zone estimate of 7 and a flagged hex 4 away gives 4.
        slotID = game.Data.FindLibVar("ownZoneFlag", "SE_Data")
        For x2 = x - 9 To x + 9
            For y2 = y - 9 To y + 9
                If (x2 >= 0 And x2 <= game.Data.MapObj(0).MapWidth) AndAlso (y2 >= 0 And y2 <= game.Data.MapObj(0).MapHeight) Then
                    ' dist first holds the flag value, then is overwritten by the real distance
                    ' when the flag is positive.
                    dist = game.Data.MapObj(0).HexObj(x2, y2).GetHexLibVarValue(slotID)

                    If dist > 0 Then
                        dist = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2)
                        If dist < Helper_GetClosestOtherCity Then
                            Helper_GetClosestOtherCity = dist
                        End If
                    End If
                End If
            Next
        Next

    End Function

    ''' <summary>
    ''' Like Helper_GetClosestOtherCity, but scans only a 9 by 9 box that wraps horizontally. It
    ''' counts hexes flagged ownZoneFlag and hexes whose location is marked as a city. It returns
    ''' the nearest such distance, or 9999 when none is found or the marked area around the spot is
    ''' too small.
    ''' </summary>
    Function Helper_GetClosestOtherCityForMakeshift(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim zoneId As Integer = CInt(CheckLibVarHex(x, y, "SE_Data", "Zones"))
        Dim x2 As Integer
        Dim y2 As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim bestDistance As Integer
        Dim dist As Integer
        Dim slotID As Integer
        Dim locId As Integer
        Dim locationStringlist As Integer
        Dim mySimpleList1 As SimpleList
        Dim hasCity As Integer
        Dim isValid As Boolean
        Dim aiObj As AIMatrix
        Dim possibleAreaCount As Integer

        Helper_GetClosestOtherCityForMakeshift = 9999

        bestDistance = 9999


        slotID = game.Data.FindLibVar("ownZoneFlag", "SE_Data")
        locationStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))

        mySimpleList1 = New SimpleList

        For tx = x - 4 To x + 4
            For ty = y - 4 To y + 4
                y2 = ty
                x2 = tx
                ' Horizontal wrap: with MapWidth 99 (100 columns), tx -2 becomes 98 and tx 101
                ' becomes 1. y is not wrapped, so rows off the map are skipped by the bounds test.
                If x2 < 0 Then x2 = game.Data.MapObj(0).MapWidth + 1 - Math.Abs(x2)
                If x2 > game.Data.MapObj(0).MapWidth Then x2 -= game.Data.MapObj(0).MapWidth + 1
                If (x2 >= 0 And x2 <= game.Data.MapObj(0).MapWidth) AndAlso (y2 >= 0 And y2 <= game.Data.MapObj(0).MapHeight) Then
                    isValid = False
                    dist = game.Data.MapObj(0).HexObj(x2, y2).GetHexLibVarValue(slotID)

                    If dist > 0 Then
                        dist = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2)
                        ' isValid needs a qualifying hex at distance 3 or more, but bestDistance
                        ' takes any distance, so a city 2 hexes away still sets the result to 2.
                        If dist >= 3 Then isValid = True
                        If bestDistance > dist Then bestDistance = dist
                    End If

                    If game.Data.MapObj(0).HexObj(x2, y2).Location > -1 Then
                        ' The location's ID, not its index, keys column 0 of the location list. A
                        ' positive value counts as a city.
                        locId = game.Data.LocObj(game.Data.MapObj(0).HexObj(x2, y2).Location).ID
                        hasCity = CInt(Val(game.Data.StringListObj(locationStringlist).GetData(0, locId, 0)))
                        If hasCity > 0 Then
                            dist = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2)
                            If dist >= 3 Then isValid = True
                            If bestDistance > dist Then bestDistance = dist
                        End If
                    End If

                    If isValid Then
                        mySimpleList1.Add((x2 * 1000) + y2, 1, x2, y2)
                    End If
                End If
            Next
        Next

        Dim bestTargetObj As AIMatrix
        bestTargetObj = New AIMatrix(DrawMod.TGame.DC2AIObj)
        aiObj = New AIMatrix(DrawMod.TGame.DC2AIObj)

        ' Builds a mask of non-sea hexes, which is passed to the expansion call below.
        For x2 = 0 To game.Data.MapObj(0).MapWidth
            For y2 = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x2, y2).LandscapeType).IsSea = False Then
                    aiObj.Value(x2, y2) = 1
                End If
            Next
        Next

        ' Seeds bestTargetObj at the tested hex before ExpandAndAddValueForAnyRegimeMask spreads
        ' it with range 15 + 4 over the land mask in aiObj.
        bestTargetObj.Value(x, y) = 1


        bestTargetObj.ExpandAndAddValueForAnyRegimeMask(15 + 4, aiObj, True, 9999, True)

        ' Counts positive hexes in the 39 by 39 box around x,y, wrapping x the same way as the
        ' first scan.
        possibleAreaCount = 0
        For tx = x - (15 + 4) To x + (15 + 4)
            For ty = y - (15 + 4) To y + (15 + 4)
                y2 = ty
                x2 = tx
                If x2 < 0 Then x2 = game.Data.MapObj(0).MapWidth + 1 - Math.Abs(x2)
                If x2 > game.Data.MapObj(0).MapWidth Then x2 -= game.Data.MapObj(0).MapWidth + 1
                If (x2 >= 0 And x2 <= game.Data.MapObj(0).MapWidth) AndAlso (y2 >= 0 And y2 <= game.Data.MapObj(0).MapHeight) Then
                    If bestTargetObj.Value(x2, y2) > 0 Then possibleAreaCount += 1
                End If
            Next
        Next

        ' 16 or fewer marked hexes rejects the spot with 9999, whatever bestDistance is. With 17
        ' or more, bestDistance is returned, and that is itself 9999 if the 9 by 9 scan found
        ' nothing.
        If possibleAreaCount <= 16 Then Helper_GetClosestOtherCityForMakeshift = 9999 : Exit Function

        Helper_GetClosestOtherCityForMakeshift = bestDistance


    End Function


End Class
