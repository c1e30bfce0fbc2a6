' Builds leftover-item lists for locations, wipes regimes and locations for a random-map reset,
' registers a new culture subtype with its people, and classifies and scores single hexes for
' farming. The two farming functions read the same per-hex temperature and rain library variables
' and the same misc-list thresholds, but GetFarmingType returns a mode and caches it in class
' fields, while GetFarmeableScore returns an uncached 0–100 score. Helper_AddCulture ties its new
' rank id to the subtype row, the ruler rows and each new people's tv0.
' ExecMakeListForLocationReturns resets tempRequestItems before calling
' Helper_MakeListForLocationRequests and only then reads it.
Option Strict Off
Option Explicit On
Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Walks every row of the locations string list and, for each selected location, sets
    ''' tempRequestItems to the location's stock minus what the request helper left in
    ''' tempRequestItems, then drops items listed in the location-returns list.
    ''' </summary>
    Sub ExecMakeListForLocationReturns(ByVal dataLib As String, ByVal dataId As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Nothing is done unless dataLib is a loaded library, because every string list below is
        ' looked up in it.
        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub

        Dim loopy As Integer
        Dim MapWid As Integer = game.Data.MapObj(0).MapWidth
        Dim mapHei As Integer = game.Data.MapObj(0).MapHeight


        Dim id, locnr, regimenr As Integer

        Dim stringlist_locations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.locations, 0, 0))
        Dim stringlist_itemgroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.itemgroup, 0, 0))
        Dim stringlist_itemgrouplinks As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.itemgrouplinks, 0, 0))
        Dim stringlist_itemgrouprequirements As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.itemgrouprequirements, 0, 0))
        Dim stringlist_structuregroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.structuregroups, 0, 0))
        Dim stringlist_structuregroupsResearchLinks As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.structuregrouplinks, 0, 0))
        Dim stringlist_unitgroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.unitgroups, 0, 0))
        Dim stringlist_unitgrouplinks As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.unitgrouplinks, 0, 0))
        Dim stringlist_buildinggroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.buildinggroups, 0, 0))
        Dim stringlist_locationreturns As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, stl.locationreturns, 0, 0))
        Dim starting As Integer
        Dim regimeId As Integer
        Dim itemId As Integer
        Dim loopstart As Integer
        starting = 0
        ' The loop runs from 0 up to and including Length.
        For loopstart = starting To game.Data.StringListObj(stringlist_locations).Length
            id = Val(game.Data.StringListObj(stringlist_locations).Data(loopstart, 0)) 'id 
            ' Column 6 is used as a location id: it is passed to GetLocationByID, and 0 or below
            ' skips the row.
            regimeId = Val(game.Data.StringListObj(stringlist_locations).Data(loopstart, 6)) 'regimeid 
            If regimeId > 0 Then
                locnr = game.HandyFunctionsObj.GetLocationByID(regimeId)
                If locnr > -1 Then
                    ' The regime is taken from the owner of the hex the location stands on, not
                    ' from the list row.
                    regimenr = game.Data.MapObj(0).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime
                    ' dataId = -1 selects every listed location whose hex owner equals
                    ' game.Data.Turn; any other value selects only the row whose column 0 matches
                    ' it.
                    If id = dataId Or (dataId = -1 And regimenr = game.data.turn) Then
                        ' Both temp lists are replaced with empty ones so nothing from an earlier
                        ' run carries into the subtraction below.
                        game.Data.LocObj(locnr).tempRequestItems = New SimpleList
                        game.Data.LocObj(locnr).tempReserveItems = New SimpleList
                        Dim mylist As SimpleList = New SimpleList
                        ' A location without an item list gets an empty one, so the Clone on the
                        ' next line always has something to copy.
                        If IsNothing(game.Data.LocObj(locnr).items) Then game.Data.LocObj(locnr).items = New ItemList
                        ' The stock is cloned so that the subtraction changes the copy and never
                        ' the location's real items.
                        mylist = game.Data.LocObj(locnr).items.List.Clone
                        Helper_MakeListForLocationRequests(dataLib, id, False, False, -1, True, True)
                        ' Whatever the helper left in tempRequestItems is removed from the stock
                        ' copy, and entries that reach a weight of 0 or lower are dropped; the
                        ' result replaces tempRequestItems, which from here on holds the leftover
                        ' stock.
                        mylist.RemoveWeight(game.Data.LocObj(locnr).tempRequestItems)
                        mylist.removeWeight0orLower()
                        game.Data.LocObj(locnr).tempRequestItems = mylist.Clone
                        If stringlist_locationreturns > 0 Then
                            ' Goes from the last index down to 0 so that RemoveNr only shifts
                            ' entries that were already visited.
                            For loopy = game.Data.LocObj(locnr).tempRequestItems.Counter To 0 Step -1

                                itemId = game.Data.LocObj(locnr).tempRequestItems.Id(loopy)
                                ' Item ids 16 to 20 and 22 are never removed here, whatever the
                                ' returns list says.
                                If Not (itemId >= 16 And itemId <= 20) And itemId <> 22 Then
                                    ' rq1 looks for a row keyed by this location id, this item id
                                    ' and 1 in column 2; rq2 uses item id 0 in column 1, which
                                    ' matches a row that covers every item of the location.
                                    Dim rq1 As Integer = Val(game.Data.StringListObj(stringlist_locationreturns).FindRow3(0, id, 1, itemId, 2, 1))
                                    Dim rq2 As Integer = Val(game.Data.StringListObj(stringlist_locationreturns).FindRow3(0, id, 1, 0, 2, 1))
                                    ' A result above -1 from either lookup removes the item, so a
                                    ' location-wide row removes all items except the exempt ids.
                                    If rq1 > -1 Then
                                        game.Data.LocObj(locnr).tempRequestItems.RemoveNr(loopy)
                                    ElseIf rq2 > -1 Then
                                        game.Data.LocObj(locnr).tempRequestItems.RemoveNr(loopy)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Clears the game for a random setup: only the existence of libname is checked, and regimes
    ''' are removed before locations.
    ''' </summary>
    Sub ExecMakeResetForRandom(ByVal libname As String, ByVal dataLib As String, ByVal resetCode As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        If game.Data.FindLibrary(libname) = -1 Then Exit Sub
        Dim MapWid As Integer = game.Data.MapObj(0).MapWidth
        Dim mapHei As Integer = game.Data.MapObj(0).MapHeight


        ' Removes from the highest index down and stops at 0, so the regime at index 0 is kept
        ' while every higher one is removed.
        While game.Data.RegimeCounter > 0
            Game.data.RemoveRegime(game.data.RegimeCounter)
        End While
        ' Stops only at -1, so every location is removed, again from the last index down.
        While Game.Data.LocCounter > -1
            Game.Data.RemoveLoc(Game.Data.LocCounter)
        End While

    End Sub


    ''' <summary>
    ''' Adds a culture subtype row to the SE_Data lists, may assign it a random sub-culture, writes
    ''' ruler values for it and creates one people per matching change row; returns the new rank id.
    ''' </summary>
    Function Helper_AddCulture(ByVal culturegroupId As Integer, ByVal GfxSetId As Integer, ByVal zoneOrig As Integer, ByVal namey As String, ByVal languageId As Integer, Optional ByVal allowSubCultureReplace As Boolean = False) As Integer
        Dim loopy, loopytop As Integer
        Dim libname As String = "SE_Data"
        Dim id, c, origcuture, gt1, gt2, gt3, n3 As Integer
        Dim neueAntwort, name1, t1, t2, n1, n2, spriteName As String
        Dim stringlist_culturesubtype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, stl.culturesubtype, 0, 0))
        Dim stringlist_culturegroups As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, stl.culturegroups, 0, 0))
        Dim stringlist_peopleChanges As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, stl.peopleChanges, 0, 0))
        Dim stringlist_individualpeoples As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, stl.individualpeoples, 0, 0))
        Dim stringlist_rulers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, stl.rulers, 0, 0))
        Dim stringlist_peoplelinks As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, stl.peoplelinks, 0, 0))
        Dim stringlist_cultureAddChanges As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, stl.cultureaddchange2, 0, 0))
        Dim stringlist_misc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, stl.misc, 0, 0))
        Dim rankId As Integer
        ' Randomizer value from the misc entry keyed 42; only its tens are used in the chance
        ' below.
        Dim cultureSubType_Randomize1 As Integer = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 42, 2))
        Dim subtypeId As Integer = 0
        ' Sub-culture replacement runs only when the Designer value is at least 199 and the caller
        ' allows it.
        If CInt(Val(game.Data.Designer)) >= 199 And allowSubCultureReplace Then
            Dim myReplacableList As New SimpleList
            For loopytop = 0 To game.Data.StringListObj(stringlist_cultureAddChanges).Length
                id = Val(game.Data.StringListObj(stringlist_cultureAddChanges).Data(loopytop, 0))
                gt1 = Val(game.Data.StringListObj(stringlist_cultureAddChanges).Data(loopytop, 2))
                gt2 = Val(game.Data.StringListObj(stringlist_cultureAddChanges).Data(loopytop, 3))
                gt3 = Val(game.Data.StringListObj(stringlist_cultureAddChanges).Data(loopytop, 4))
                If gt1 = culturegroupId Then
                    ' Percent chance per candidate: column 3 plus column 4 times the tens of the
                    ' randomizer, e.g. 20 + 2*5 = 30 when the randomizer is 25.
                    c = gt2 + CInt(Floor(cultureSubType_Randomize1 / 10)) * gt3
                    If RandyNumber.Next(0, 100) < c Then
                        ' Every candidate that passes its roll gets the same weight of 10 before
                        ' one id is drawn from the list.
                        myReplacableList.Add(id, 10, 0, 0, 0, 0, 0, False, False)
                    End If
                End If
            Next
            If myReplacableList.Counter > -1 Then
                id = myReplacableList.GetRandomIdbasedOnWeight
                ' An id of 0 or lower from the draw leaves subtypeId at 0.
                If id > 0 Then
                    subtypeId = id
                End If
            End If
        End If
        ' The new rank id is one more than the highest column-0 value, e.g. 7 gives 8; a negative
        ' result is raised to 0 first, so the lowest id is 1.
        rankId = game.Data.StringListObj(stringlist_cultureSubtype).GetHighestValue(0, False)
        If rankId < 0 Then rankId = 0
        rankId += 1
        ' Designer 199 or higher stores subtypeId in column 6; below that the column is left
        ' empty.
        If CInt(Val(game.Data.Designer)) >= 199 Then
            game.Data.StringListObj(stringlist_cultureSubtype).AddRowWithData(rankId.ToString, culturegroupId.ToString, GfxSetId.ToString, zoneOrig.ToString, namey, languageId.ToString, subtypeId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        Else
            game.Data.StringListObj(stringlist_cultureSubtype).AddRowWithData(rankId.ToString, culturegroupId.ToString, GfxSetId.ToString, zoneOrig.ToString, namey, languageId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If
        ' Base break value from column 10 of the culture-group row keyed by culturegroupId; every
        ' people created below starts from it.
        Dim basebreak As Integer = Val(game.Data.StringListObj(stringlist_culturegroups).GetData(0, culturegroupId, 10))
        For loopytop = 0 To game.Data.StringListObj(stringlist_peoplelinks).Length
            id = Val(game.Data.StringListObj(stringlist_peoplelinks).Data(loopytop, 0))
            n1 = game.Data.StringListObj(stringlist_peoplelinks).Data(loopytop, 1)
            gt1 = Val(game.Data.StringListObj(stringlist_peoplelinks).Data(loopytop, 2))
            gt2 = Val(game.Data.StringListObj(stringlist_peoplelinks).Data(loopytop, 3))
            gt3 = 0
            ' Column 4 is read only when the Designer value is at least 199; below that gt3 stays
            ' 0, so every link row of the group applies.
            If CInt(Val(game.Data.Designer)) >= 199 Then
                gt3 = Val(game.Data.StringListObj(stringlist_peoplelinks).Data(loopytop, 4))
                If gt3 < 1 Then gt3 = 0
            End If
            ' A link row applies when it names this group and is either generic (gt3 of 0) or tied
            ' to the chosen subtypeId.
            If id = culturegroupId And (gt3 = 0 Or gt3 = subtypeId) Then
                ' c is drawn from RandyNumber with gt1 and gt2 as its bounds.
                c = RandyNumber.Next(gt1, gt2)
                ' Writes c into the rulers list for the row keyed by the new rank id and the
                ' link's column-1 value.
                game.Data.StringListObj(stringlist_rulers).SetData2(0, rankId, 1, n1, 2, c, True)
            End If
        Next


        For loopytop = 0 To game.Data.StringListObj(stringlist_peopleChanges).Length
            id = Val(game.Data.StringListObj(stringlist_peopleChanges).Data(loopytop, 0))
            origcuture = Val(game.Data.StringListObj(stringlist_peopleChanges).Data(loopytop, 1))

            ' One people is created for each change row whose column 0 equals GfxSetId and column
            ' 1 equals culturegroupId.
            If id = GfxSetId And origcuture = culturegroupId Then
                n3 = Val(game.Data.StringListObj(stringlist_peopleChanges).Data(loopytop, 3))
                t1 = game.Data.StringListObj(stringlist_individualpeoples).GetData(0, n3, 1)
                ' The people's name is the culture name, a space and column 1 of the
                ' individual-peoples row keyed by n3.
                neueAntwort = namey & " " & t1
                name1 = game.Data.StringListObj(stringlist_peopleChanges).Data(loopytop, 4)
                t2 = game.Data.StringListObj(stringlist_peopleChanges).Data(loopytop, 5)
                n1 = game.Data.StringListObj(stringlist_peopleChanges).Data(loopytop, 6)
                n2 = game.Data.StringListObj(stringlist_peopleChanges).Data(loopytop, 7)
                spriteName = game.Data.StringListObj(stringlist_peopleChanges).Data(loopytop, 11)
                game.Data.AddPeople()
                ' The new people is addressed through PeopleCounter right after AddPeople.
                loopy = game.Data.PeopleCounter
                ' An empty column 11 keeps the default national sprite; otherwise the sprite is
                ' taken from the shadow folder.
                If spriteName.Length > 0 Then
                    game.Data.PeopleObj(loopy).ReplaceNationalSprite("shadow/" & spriteName)
                End If
                game.Data.PeopleObj(loopy).Name = neueAntwort
                game.Data.PeopleObj(loopy).PeopleGroup = 0
                ' tv0 holds the new rank id and tv1 the individual-peoples id n3.
                game.Data.PeopleObj(loopy).tv0 = rankId
                game.Data.PeopleObj(loopy).tv1 = n3
                game.Data.PeopleObj(loopy).BreakAt = basebreak

                ' Break value is lowered by n3: 2 and 13 take 10, 3 and 14 take 20, 4 takes 30;
                ' e.g. basebreak 25 with n3 = 4 gives -5.
                If n3 = 2 Then game.Data.PeopleObj(loopy).BreakAt -= 10
                If n3 = 3 Then game.Data.PeopleObj(loopy).BreakAt -= 20
                If n3 = 4 Then game.Data.PeopleObj(loopy).BreakAt -= 30
                If n3 = 13 Then game.Data.PeopleObj(loopy).BreakAt -= 10
                If n3 = 14 Then game.Data.PeopleObj(loopy).BreakAt -= 20
                ' Negative results are raised to 0, so the -5 above becomes 0.
                If game.Data.PeopleObj(loopy).BreakAt < 0 Then game.Data.PeopleObj(loopy).BreakAt = 0
                ' Group 107 gets a base morale of 100.
                If culturegroupId = 107 Then
                    game.Data.PeopleObj(loopy).BaseMorale(0) = 100
                End If
                ' Groups 121 to 129 get base morale equal to 100 minus the break value, e.g.
                ' BreakAt 40 gives 60.
                If culturegroupId >= 121 And culturegroupId <= 129 Then
                    game.Data.PeopleObj(loopy).BaseMorale(0) = 100 - game.Data.PeopleObj(loopy).BreakAt
                End If
            End If
        Next
        Return rankId
    End Function

    ''' <summary>
    ''' Returns a farming mode for hex (x, y): starts from the misc entry keyed 8, and any failed
    ''' climate, rain or soil test sets it to 2.
    ''' </summary>
    Function GetFarmingType(ByVal x As Integer, ByVal y As Integer) As Integer
        ' A cache filled for another game id is marked unset, so results never leak between games.
        If cacheFarmTypeSet And Not cacheFarmTypeGameId = game.Data.GameID Then
            cacheFarmTypeSet = False
        End If
        If Not cacheFarmTypeSet Then
            cacheFarmTypeGameId = Game.Data.GameID
            cacheFarmTypeSet = True
            ' Array bounds are MapWidth + 1 and MapHeight + 1; ReDim also clears every cached
            ' entry to 0.
            ReDim cacheFarmType(Game.Data.MapObj(0).MapWidth + 1, Game.Data.MapObj(0).MapHeight + 1)
        Else
            ' An existing cache is rebuilt and cleared when either bound is smaller than the
            ' current map needs.
            If Not (cacheFarmType.GetUpperBound(0) >= Game.Data.MapObj(0).MapWidth + 1 And (Game.Data.MapObj(0).MapHeight + 1) <= cacheFarmType.GetUpperBound(1)) Then
                cacheFarmTypeGameId = Game.Data.GameID
                cacheFarmTypeSet = True
                ReDim cacheFarmType(Game.Data.MapObj(0).MapWidth + 1, Game.Data.MapObj(0).MapHeight + 1)
            End If
        End If
        ' 0 means not yet computed, so a mode of 0 or below is worked out again on each call.
        If cacheFarmType(x, y) > 0 Then
            Return cacheFarmType(x, y)
        End If

        Dim min1, min2, avg1option As Integer
        Dim cl As CoordList
        Dim libname As String = "SE_Data"
        Dim mapwid As Integer
        Dim mapHei As Integer
        Dim min3, max1, max2, x1, y1, max3, changemode, b3, b2, b1 As Integer
        Dim xs1, xs2, ys2 As Integer
        Dim s, s2, s3 As SimpleList
        Dim min4, max4, min5, max5 As Integer
        Dim mintotal1, mintotal2, maxtotal1 As Integer

        Dim stringlist_misc As Integer
        stringlist_misc = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(libname, stl.misc, 0, 0))
        ' Starting mode from the misc entry keyed 8; the tests below can only change it to 2.
        changemode = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 8, 2))
        mapwid = game.Data.MapObj(0).MapWidth
        mapHei = game.Data.MapObj(0).MapHeight
        Dim field3, field4, field5, field6, field7, field8 As Integer
        field3 = game.Data.FindLibVar("Zones", libname)
        field4 = game.Data.FindLibVar("temperatureMapWinter", "SE_Random")
        field5 = game.Data.FindLibVar("temperatureMapSummer", "SE_Random")
        field6 = game.Data.FindLibVar("rain", libname)
        field7 = game.Data.FindLibVar("rainMapWinter", "SE_Random")
        field8 = game.Data.FindLibVar("rainMapSummer", "SE_Random")
        ' Each matrix holds a value only for (x, y).
        Dim TempMapWinter, rainMap, rainMapWinter, rainMapSummer, tempMapSummer As New AIMatrix(game.DC2AIObj)
        x1 = x
        y1 = y
        TempMapWinter.Value(x1, y1) = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field4)
        tempMapSummer.Value(x1, y1) = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field5)
        rainMap.Value(x1, y1) = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field6)
        rainMapWinter.Value(x1, y1) = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field7)
        rainMapSummer.Value(x1, y1) = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field8)
        ' Positive rain values are scaled by the hex's water modifier as a percentage, e.g. 80
        ' with a modifier of 50 becomes 40.
        If rainMap.Value(x1, y1) > 0 Then
            rainMap.Value(x1, y1) = rainMap.Value(x1, y1) * GetHexRainWaterMod(x1, y1).moddy / 100
        End If
        If rainMapWinter.Value(x1, y1) > 0 Then
            rainMapWinter.Value(x1, y1) = rainMapWinter.Value(x1, y1) * GetHexRainWaterMod(x1, y1).moddy / 100
        End If
        If rainMapSummer.Value(x1, y1) > 0 Then
            rainMapSummer.Value(x1, y1) = rainMapSummer.Value(x1, y1) * GetHexRainWaterMod(x1, y1).moddy / 100
        End If
        min1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 20, 2))
        max1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 21, 2))
        max2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 22, 2))
        min2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 23, 2))
        min3 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 24, 2))
        max3 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 25, 2))
        max4 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 26, 2))

        b1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 30, 2))
        b2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 31, 2))
        avg1option = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 32, 2))
        b3 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 33, 2))
        xs1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 34, 2))
        xs2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 35, 2))
        ys2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 36, 2))
        s = New SimpleList
        s2 = New SimpleList
        cl = New CoordList
        s3 = New SimpleList
        ' max4 read above is overwritten here; max5 is not set before use, so it starts at 0.
        min4 = 999
        max4 = -999
        min5 = 999
        maxtotal1 = -999
        mintotal1 = 999
        mintotal2 = 999
        min5 = 999
        x1 = x
        y1 = y
        If rainMapSummer.Value(x1, y1) > max5 Then max5 = rainMapSummer.Value(x1, y1)
        If rainMapWinter.Value(x1, y1) > max5 Then max5 = rainMapWinter.Value(x1, y1)
        ' min5 ends as the lower seasonal rain and min4/max4 as the lower and higher seasonal
        ' temperature of the hex.
        If rainMapSummer.Value(x1, y1) < min5 Then min5 = rainMapSummer.Value(x1, y1)
        If rainMapWinter.Value(x1, y1) < min5 Then min5 = rainMapWinter.Value(x1, y1)

        If tempMapSummer.Value(x1, y1) > max4 Then max4 = tempMapSummer.Value(x1, y1)
        If TempMapWinter.Value(x1, y1) > max4 Then max4 = TempMapWinter.Value(x1, y1)
        If tempMapSummer.Value(x1, y1) < min4 Then min4 = tempMapSummer.Value(x1, y1)
        If TempMapWinter.Value(x1, y1) < min4 Then min4 = TempMapWinter.Value(x1, y1)

        ' Mode 1 is set to 2 for cold hexes, e.g. max1 = 5, min4 = 0, max4 = 12 passes the first
        ' test, and for hexes whose highest temperature passes the min2/min3 limits.
        If changemode = 1 Then
            If min4 < max1 - 4 And max4 < max1 + 10 Then
                changemode = 2
            End If
            If min4 < max1 - 2 And max4 < max1 + 5 Then
                changemode = 2
            End If
            If max4 > min2 And min4 > min2 - 5 Then
                changemode = 2
            End If
            If max4 > min2 + (min3 - min2) / 2 Then
                changemode = 2
            End If
        End If
        ' Mode 3 is tested the same way with b2 as the cold limit and b3/xs1 as the warm limits.
        If changemode = 3 Then
            If min4 < b2 - 4 And max4 < b2 + 10 Then
                changemode = 2
            End If
            If min4 < b2 - 2 And max4 < b2 + 5 Then
                changemode = 2
            End If
            If max4 > b3 And min4 > b3 - 5 Then
                changemode = 2
            End If
            If max4 > b3 + (xs1 - b3) / 2 Then
                changemode = 2
            End If
        End If
        Dim antitherm1 As Integer
        Dim fiel2, fiel3, fiel4 As Integer
        antitherm1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 1, 2))
        fiel2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 2, 2))
        fiel3 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 3, 2))
        fiel4 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 4, 2))

        ' antitherm is 0 or negative; it is taken off only for mode 3 (fiel4) and mode 1 (fiel2
        ' and fiel3, each only when 1 to 8).
        Dim antitherm As Integer
        antitherm = 0
        If changemode = 3 Then
            If fiel4 > 0 Then
                antitherm -= fiel4 * 3
            End If
        ElseIf changemode = 1 Then
            If fiel2 > 0 And fiel2 < 9 Then
                antitherm -= fiel2 * 3
            End If
            If fiel3 > 0 And fiel3 < 9 Then
                antitherm -= fiel3 * 3
            End If
        End If
        ' Sum of lowest temperature, highest temperature and antitherm, halved, is compared with
        ' the limit; e.g. 4 + 20 - 6 = 18, 18/2 = 9, which is below min1 - 2 when min1 is 12.
        If changemode = 3 Then
            If (min4 + max4 + antitherm) / 2 < b1 - 2 Then
                changemode = 2
            End If
        Else
            If (min4 + max4 + antitherm) / 2 < min1 - 2 Then
                changemode = 2
            End If
        End If
        ' Factor from the lowest seasonal rain; any result below 1.05 sets mode 2, so min5 must be
        ' 60 or more (factor 1.1) for mode 1 to remain.
        Dim metallikely As Single
        metallikely = 1
        If min5 < 2 Then
            metallikely *= 0.5F
        ElseIf min5 < 10 Then
            metallikely *= 0.66F
        ElseIf min5 < 30 Then
            metallikely *= 0.8F
        ElseIf min5 < 60 Then
            metallikely *= 1
        ElseIf min5 < 90 Then
            metallikely *= 1.1F
        ElseIf min5 < 140 Then
            metallikely *= 1.3F
        ElseIf min5 < 200 Then
            metallikely *= 1.5F
        ElseIf min5 < 300 Then
            metallikely *= 1.7F
        Else
            metallikely *= 2.0F
        End If
        ' For mode 3 a zero xs2 or ys2 forces the factor to 2.0, which always passes the check
        ' below.
        If changemode = 3 AndAlso (xs2 = 0 Or ys2 = 0) Then
            metallikely = 2.0F
        End If
        If metallikely < 1.05F Then
            changemode = 2
        End If
        Dim soilmetalModIn As Integer
        ' Soil-metal modifier of the hex: mode 1 needs at least 66 and mode 3 at least 50.
        soilmetalModIn = GetHexSoilMetalMod(x, y).moddy
        If changemode = 1 And soilmetalModIn < 66 Then
            changemode = 2
        ElseIf changemode = 3 And soilmetalModIn < 50 Then
            changemode = 2
        End If
        Dim rainModIn As Integer
        ' Only mode 1 also needs a rain-water modifier of at least 66.
        rainModIn = GetHexRainWaterMod(x, y).moddy
        If changemode = 1 And rainModIn < 66 Then
            changemode = 2
        End If

        ' The final mode is cached for the hex, so later calls with the same game id and map size
        ' return it straight away.
        cacheFarmType(x, y) = changemode
        Return changemode
    End Function

    ''' <summary>
    ''' Scores hex (x, y) from 0 to 100 for farming type forFarmType, with no caching; types other
    ''' than 1 and 3 keep hpscore at 0, so they always score 0.
    ''' </summary>
    Function GetFarmeableScore(ByVal x As Integer, ByVal y As Integer, ByVal forFarmType As Integer) As Integer
        Dim cl As CoordList
        Dim libname As String = "SE_Data"
        Dim mapwid As Integer
        Dim mapHei As Integer
        Dim min1, min2, min3, max1, max2, x2, y2, maxtotal1, maxtotal2, max3, mintotal1, mintotal2, x1, y1 As Integer
        Dim b1, b2, b3, avg1option, avg1 As Integer
        Dim xs1, xs2, ys2 As Integer
        Dim s, s2, s3 As SimpleList
        Dim min4, max4, min5, min6 As Integer
        Dim a1, a2, a3 As Integer
        Dim stringlist_misc As Integer
        stringlist_misc = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(libname, stl.misc, 0, 0))
        mapwid = game.Data.MapObj(0).MapWidth
        mapHei = game.Data.MapObj(0).MapHeight
        Dim field3, field4, field5, field6, field7, field8 As Integer
        field3 = game.Data.FindLibVar("Zones", libname)
        field4 = game.Data.FindLibVar("temperatureMapWinter", "SE_Random")
        field5 = game.Data.FindLibVar("temperatureMapSummer", "SE_Random")
        field6 = game.Data.FindLibVar("rain", libname)
        field7 = game.Data.FindLibVar("rainMapWinter", "SE_Random")
        field8 = game.Data.FindLibVar("rainMapSummer", "SE_Random")
        ' An extra rain map from SE_Random, used only in the rain average below.
        Dim field9 As Integer = game.Data.FindLibVar("rainMap", "SE_Random")
        Dim TempMapWinter, tempMapSummer, rainMap, rainMapWinter, rainMapSummer, rainMap2 As Integer
        TempMapWinter = 0
        rainMap = 0
        rainMapWinter = 0
        rainMapSummer = 0
        tempMapSummer = 0
        rainMap2 = 0
        x1 = x
        y1 = y
        TempMapWinter = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field4)
        tempMapSummer = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field5)
        rainMap = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field6)
        rainMapWinter = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field7)
        rainMapSummer = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field8)
        rainMap2 = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(field9)
        min1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 20, 2))
        max1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 21, 2))
        max2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 22, 2))
        min2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 23, 2))
        min3 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 24, 2))
        max3 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 25, 2))
        max4 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 26, 2))
        b1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 30, 2))
        b2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 31, 2))
        avg1option = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 32, 2))
        b3 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 33, 2))
        xs1 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 34, 2))
        xs2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 35, 2))
        ys2 = Val(game.Data.StringListObj(stringlist_misc).GetData(0, 36, 2))
        s = New SimpleList
        s2 = New SimpleList
        cl = New CoordList
        s3 = New SimpleList
        mintotal1 = 999
        maxtotal1 = -999
        mintotal2 = 999
        maxtotal2 = -999
        min4 = 999
        min6 = 999
        min5 = 999
        GetFarmeableScore = 0
        x2 = x
        y2 = y
        ' avg1 starts at 0 and ends as the higher seasonal rain; min5 is the lower seasonal rain.
        If rainMapSummer > avg1 Then
            avg1 = rainMapSummer
        End If
        If rainMapWinter > avg1 Then
            avg1 = rainMapWinter
        End If
        If rainMapSummer < min5 Then
            min5 = rainMapSummer
        End If
        If rainMapWinter < min5 Then
            min5 = rainMapWinter
        End If
        ' maxtotal1 and mintotal1 become the higher and lower seasonal temperature of the hex.
        If tempMapSummer > maxtotal1 Then
            maxtotal1 = tempMapSummer
        End If
        If TempMapWinter > maxtotal1 Then
            maxtotal1 = TempMapWinter
        End If
        If tempMapSummer < mintotal1 Then
            mintotal1 = tempMapSummer
        End If
        If TempMapWinter < mintotal1 Then
            mintotal1 = TempMapWinter
        End If
        Dim rain3 As Integer
        ' rainMap2 counts twice, e.g. summer 100, winter 60, rainMap2 200 gives (100 + 60 + 400) /
        ' 4 = 140.
        rain3 = (rainMapSummer + rainMapWinter + rainMap2 + rainMap2) / 4
        Dim hpscore As Integer
        If forFarmType = 1 Then

            ' Type 1 scales both rain values by the hex's water modifier as a percentage, as
            ' GetFarmingType does.
            min5 = min5 * GetHexRainWaterMod(x, y).moddy / 100
            rain3 = rain3 * GetHexRainWaterMod(x, y).moddy / 100
            hpscore = 100
            a1 = Helper_MinimalToGoodMod(min1, max1, mintotal1)
            a2 = Helper_MinimalToGoodMod(min3, min2, maxtotal1)
            ' hpscore becomes 100 times the lower of the two Helper_MinimalToGoodMod results,
            ' divided by 100.
            a3 = Min(a1, a2)
            hpscore = hpscore * a3 / 100
        End If
        If forFarmType = 3 Then
            If (ys2 + xs2) <> 0 Then
                ' Type 3 scales rain by 100 over the mean of ys2 and xs2, e.g. a mean of 50 turns
                ' 80 into 160; a zero sum leaves rain unscaled.
                min5 = min5 * 100 / ((ys2 + xs2) / 2)
                rain3 = rain3 * 100 / ((ys2 + xs2) / 2)
            End If
            hpscore = 100
            a1 = Helper_MinimalToGoodMod(b1, b2, mintotal1)
            a2 = Helper_MinimalToGoodMod(xs1, b3, maxtotal1)
            a3 = Min(a1, a2)
            hpscore = hpscore * a3 / 100
        End If
        ' Factors from lowest rain and average rain are multiplied, e.g. min5 45 gives 1.0 and
        ' rain3 100 gives 0.8, so 0.8.
        Dim metallikely As Single
        metallikely = 1
        If min5 < 2 Then
            metallikely *= 0.5F
        ElseIf min5 < 10 Then
            metallikely *= 0.66F
        ElseIf min5 < 30 Then
            metallikely *= 0.8F
        ElseIf min5 < 60 Then
            metallikely *= 1
        ElseIf min5 < 90 Then
            metallikely *= 1.05F
        ElseIf min5 < 140 Then
            metallikely *= 1.1F
        ElseIf min5 < 200 Then
            metallikely *= 1.15F
        ElseIf min5 < 300 Then
            metallikely *= 1.2F
        Else
            metallikely *= 1.3F
        End If
        If rain3 < 20 Then
            metallikely *= 0.6F
        ElseIf rain3 < 50 Then
            metallikely *= 0.7F
        ElseIf rain3 < 150 Then
            metallikely *= 0.8F
        ElseIf rain3 < 200 Then
            metallikely *= 0.9F
        ElseIf rain3 < 280 Then
            metallikely *= 1.0F
        ElseIf rain3 < 370 Then
            metallikely *= 1.1F
        ElseIf rain3 < 470 Then
            metallikely *= 1.2F
        ElseIf rain3 < 600 Then
            metallikely *= 1.3F
        ElseIf rain3 < 800 Then
            metallikely *= 1.4F
        Else
            metallikely *= 1.5F
        End If
        ' Factors above 1 are cut to 1, so rain can only lower the score; e.g. hpscore 90 times
        ' 0.8 gives 72.
        If metallikely > 1 Then metallikely = 1
        GetFarmeableScore = hpscore * metallikely
        ' The result is kept within 0 to 100.
        If GetFarmeableScore < 0 Then GetFarmeableScore = 0
        If GetFarmeableScore > 100 Then GetFarmeableScore = 100
    End Function

End Class
