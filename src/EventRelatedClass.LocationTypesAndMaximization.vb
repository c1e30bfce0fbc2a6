' Recomputes location types on the map, caps produced item stocks, and picks a hex by its
' "hexname" value, using string lists from the SE_Data library that each routine looks up at its
' start. Helper_SetLocationTypeForHex adds up the sdb22 entries on each hex with a location in a
' rectangle, sorting them into categories taken from sdb14. It then matches those totals against
' requirement rows in sdb58 to choose the location's Type, or removes the location.
' ExecMakeMaximization works for the regime whose turn it is: for AI regimes it first raises items
' 16 to 22 at owned locations and SHQ units, then it caps six produced items against those items,
' sells any excess through Helper_SaleOfItemByRegime, and adjusts logs and HQ stocks.
' Helper_GetBestHexNameCoord returns the first hex whose "hexname" value equals an id, or the one
' most surrounded by others with that value.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Walks every hex from (fromix, fromiy) to (toIx2, toIy2), with both bounds inclusive, and
    ''' recomputes the Type of each location it finds from the sdb22 entries placed on that hex. A
    ''' hex that matches no sdb58 row loses its SpecialSprite2, and also loses its location when its
    ''' city count is below 1.
    ''' </summary>
    Public Sub Helper_SetLocationTypeForHex(ByVal fromix As Integer, ByVal fromiy As Integer, ByVal toIx2 As Integer, ByVal toIy2 As Integer)
        Dim libname As String = "SE_Data"
        Dim hexix, hexiy, rowflag, sdb14, sdb22, sdb58, sdb50, sdb12, sdb44 As Integer
        Dim hexlocid, foundvalue, zone, foundnumber, ctmtotal, locid, libkcounter, zones_el, iscounted As Integer
        Dim citynumber, internumber, khnelnumber, accesnumber, bunkernumber, atomcounter, locnumber, totalatoms, totalnumber As Integer
        Dim reqcity, reqinter, reqkhnel, reqacces, reqbunker, reqatom, reqloc, reqother, reqtotal, typeid, typescore As Integer
        Dim rownr, passnr As Integer
        Dim propose As SimpleList

        ' The string list indices are looked up once, before the loops, and every hex reuses them.
        sdb50 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 288, 0, 0))
        sdb44 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 123, 0, 0))
        sdb12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 160, 0, 0))
        sdb22 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 148, 0, 0))
        sdb58 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 368, 0, 0))
        sdb14 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 144, 0, 0))

        ' Index of the "Zones" library variable; each hex's value for it is the zone number used
        ' as the row key for sdb44 and sdb12.
        libkcounter = game.Data.FindLibVar("Zones", libname)
        For hexix = fromix To toIx2
            For hexiy = fromiy To toIy2
                If hexix = 122 And hexiy = 83 Then
                    hexix = hexix
                End If
                ' Hexes whose Location is -1 are skipped; any other value indexes LocObj.
                If game.Data.MapObj(0).HexObj(hexix, hexiy).Location > -1 Then

                    foundnumber = 0
                    hexlocid = game.Data.LocObj(game.Data.MapObj(0).HexObj(hexix, hexiy).Location).ID
                    zones_el = hexlocid
                    zone = game.Data.MapObj(0).HexObj(hexix, hexiy).GetHexLibVarValue(libkcounter)
                    ' The arguments pair column 3 with x and column 4 with y and read column 1.
                    ' This is the same match that the row loop below performs, so a positive
                    ' result means an sdb22 entry sits on this hex.
                    foundvalue = CInt(Val(game.Data.StringListObj(sdb22).GetData2(3, hexix, 4, hexiy, 1)))

                    If foundvalue > 0 Then
                        foundnumber = 1
                    Else
                        ' Fallback is column 6 of the zone's sdb44 row. The hex is processed when
                        ' either value is positive, even if the sdb44 value is a different
                        ' location ID from this hex's.
                        foundvalue = CInt(Val(game.Data.StringListObj(sdb44).GetData(0, zone, 6)))
                        If foundvalue = hexlocid Then
                            foundnumber = 1
                        End If
                    End If

                    If foundvalue > 0 Then

                        ' The per-hex tallies are reset here, so no count carries over from the
                        ' previous hex.
                        citynumber = 0
                        internumber = 0
                        khnelnumber = 0
                        accesnumber = 0
                        bunkernumber = 0
                        atomcounter = 0
                        locnumber = 0
                        totalatoms = 0
                        totalnumber = 0

                        ' The city count is column 2 of the sdb12 row whose column 0 is the zone
                        ' and column 1 is "city". It applies only when the zone's sdb44 column 6
                        ' names this very location. Otherwise citynumber stays 0, which is what
                        ' later allows the second matching pass.
                        If CInt(Val(game.Data.StringListObj(sdb44).GetData(0, zone, 6))) = zones_el Then
                            citynumber = CInt(Val(game.Data.StringListObj(sdb12).GetData2(0, zone, 1, "city", 2)))
                        End If


                        ' Adds the size (sdb14 column 2) of every sdb22 entry on this hex into
                        ' counters, choosing the counter by sdb14 column 10.
                        For rownr = 0 To game.Data.StringListObj(sdb22).Length
                            If CInt(Val(game.Data.StringListObj(sdb22).Data(rownr, 3))) = hexix Then
                                If CInt(Val(game.Data.StringListObj(sdb22).Data(rownr, 4))) = hexiy Then
                                    ' Column 1 of the sdb22 row is the key of the entry's sdb14
                                    ' row. It overwrites the flag value that foundnumber held
                                    ' earlier.
                                    foundnumber = CInt(Val(game.Data.StringListObj(sdb22).Data(rownr, 1)))
                                    ctmtotal = CInt(Val(game.Data.StringListObj(sdb14).GetData(0, foundnumber, 2)))
                                    ' Rows with a positive column 8 count only toward atomcounter
                                    ' and are left out of totalnumber and of every other counter.
                                    If CInt(Val(game.Data.StringListObj(sdb22).Data(rownr, 8))) > 0 Then
                                        atomcounter += ctmtotal
                                    Else
                                        locid = CInt(Val(game.Data.StringListObj(sdb14).GetData(0, foundnumber, 10)))

                                        ' iscounted records whether a category claimed this entry.
                                        ' Unclaimed entries fall through to the 551 to 557 key
                                        ' check and then into totalatoms.
                                        iscounted = 0
                                        If locid = 5 Then
                                            khnelnumber += ctmtotal
                                            iscounted = 1
                                        End If
                                        If locid >= 27 And locid <= 30 Then
                                            khnelnumber += ctmtotal
                                            iscounted = 1
                                        End If

                                        If locid = 1 Then
                                            internumber += ctmtotal
                                            iscounted = 1
                                        End If
                                        If locid >= 17 And locid <= 20 Then
                                            internumber += ctmtotal
                                            iscounted = 1
                                        End If

                                        If locid = 3 Then
                                            accesnumber += ctmtotal
                                            iscounted = 1
                                        End If
                                        If locid = 10 Then
                                            accesnumber += ctmtotal
                                            iscounted = 1
                                        End If

                                        If locid = 2 Then
                                            bunkernumber += ctmtotal
                                            iscounted = 1
                                        End If
                                        If locid >= 21 And locid <= 26 Then
                                            bunkernumber += ctmtotal
                                            iscounted = 1
                                        End If

                                        ' Column 10 values 7 to 9 count toward locnumber.
                                        ' Otherwise an sdb14 column 4 of 5 also adds to locnumber
                                        ' but leaves iscounted at 0, so the same entry still
                                        ' reaches the checks below.
                                        If locid >= 7 And locid <= 9 Then
                                            locnumber += ctmtotal
                                            iscounted = 1
                                        Else
                                            If CInt(Val(game.Data.StringListObj(sdb14).GetData(0, foundnumber, 4))) = 5 Then
                                                locnumber += ctmtotal
                                            End If
                                        End If

                                        If iscounted = 0 Then
                                            If foundnumber >= 551 And foundnumber <= 557 Then
                                                locnumber += ctmtotal
                                                iscounted = 1
                                            End If
                                        End If
                                        If iscounted = 0 Then
                                            totalatoms += ctmtotal
                                        End If

                                        ' totalnumber sums every entry without a positive column
                                        ' 8, whichever counter it went into. Example: an entry of
                                        ' size 2 with column 10 = 1 and one of size 3 with column
                                        ' 10 = 2 give internumber 2, bunkernumber 3 and
                                        ' totalnumber 5.
                                        totalnumber += ctmtotal
                                    End If
                                End If
                            End If
                        Next
                        If hexix = 25 And hexiy = 10 Then
                            hexix = hexix
                        End If
                        ' The access count is kept only when it makes up the whole total;
                        ' otherwise it is moved into bunkernumber. Example: accesnumber 2 with
                        ' totalnumber 5 gives bunkernumber +2 and accesnumber 0, while accesnumber
                        ' 3 with total 3 stays.
                        If accesnumber <> totalnumber Then
                            bunkernumber += accesnumber
                            accesnumber = 0
                        End If

                        ' A fresh candidate list is built for each hex from the sdb58 rows that
                        ' this hex satisfies.
                        propose = New SimpleList
                        ' When sdb58 is not found, this hex keeps its Type, location and sprite
                        ' unchanged.
                        If sdb58 > -1 Then

                            ' Pass 1 admits rows whose column 0 is met by citynumber. Pass 2 is a
                            ' fallback that runs only while nothing has matched and the hex has no
                            ' city count; it tests column 0 against totalnumber instead. Because
                            ' propose.Counter is checked for every row, pass 2 adds at most one
                            ' row.
                            For passnr = 1 To 2
                                For rownr = 0 To game.Data.StringListObj(sdb58).Length
                                    rowflag = 0

                                    ' Columns 0 to 8 are minimum counts, each compared with one
                                    ' tally; column 10 is the type id and column 11 its score.
                                    reqcity = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 0)))
                                    reqinter = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 1)))
                                    reqkhnel = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 2)))
                                    reqacces = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 3)))
                                    reqbunker = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 4)))
                                    reqatom = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 5)))
                                    reqloc = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 6)))
                                    reqother = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 7)))
                                    reqtotal = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 8)))
                                    typeid = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 10)))
                                    typescore = CInt(Val(game.Data.StringListObj(sdb58).Data(rownr, 11)))

                                    If reqloc = 1 And locnumber = 1 Then
                                        reqcity = reqcity
                                    End If

                                    If (citynumber >= reqcity And passnr = 1) Or (propose.Counter = -1 And passnr = 2 And citynumber = 0 And totalnumber >= reqcity) Then
                                        ' Every remaining minimum must be met, and any shortfall
                                        ' rejects the row. Example: a row needing 1 in column 1
                                        ' and 0 elsewhere passes with internumber 2 but fails with
                                        ' internumber 0.
                                        If internumber >= reqinter AndAlso khnelnumber >= reqkhnel AndAlso accesnumber >= reqacces AndAlso bunkernumber >= reqbunker AndAlso atomcounter >= reqatom AndAlso locnumber >= reqloc AndAlso totalatoms >= reqother AndAlso totalnumber >= reqtotal Then
                                            propose.Add(typescore, typeid, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If

                                Next
                            Next

                            ' After ReverseSort, the entry at index 0 supplies the new location
                            ' type; the other candidates are discarded.
                            propose.ReverseSort()
                            If propose.Counter > -1 Then
                                If game.Data.MapObj(0).HexObj(hexix, hexiy).Location > -1 Then
                                    game.Data.LocObj(game.Data.MapObj(0).HexObj(hexix, hexiy).Location).Type = propose.Id(0)
                                End If
                            Else
                                ' No row matched. A hex without a city count loses its location:
                                ' RemoveLoc runs first because it takes the hex's Location index,
                                ' and the hex is cleared to -1 after it. SpecialSprite2 is cleared
                                ' in either case.
                                If citynumber < 1 And game.Data.MapObj(0).HexObj(hexix, hexiy).Location > -1 Then
                                    game.Data.RemoveLoc(game.Data.MapObj(0).HexObj(hexix, hexiy).Location)
                                    game.Data.MapObj(0).HexObj(hexix, hexiy).Location = -1
                                End If
                                game.Data.MapObj(0).HexObj(hexix, hexiy).SpecialSprite2 = -1
                            End If
                        End If

                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Caps six produced items at each owned location and each SHQ unit against a matching limit
    ''' item, and sells any excess through Helper_SaleOfItemByRegime. isFreeProdMode removes the
    ''' log-based ceiling on how much HQ stock may raise a location's limit.
    ''' </summary>
    Public Sub ExecMakeMaximization(ByVal isFreeProdMode As Boolean)

        Dim libname As String = "SE_Data"
        Dim temp1, temp2, itemnr, weight, stemp1, foundnumber, movestep, foundvar, amount, limit, logsum, loopnr, produceitem As Integer
        Dim sdb44, sdb51, sdb53, sdb54, sdb12, sdb14, sdb22, sdb34, sdb50, sdb58, sdb65, sdb171, sdbz, isadd, sdb178, sdb163, sdb204 As Integer
        Dim mapwidth, mapheight, cregime, cregimeid, market, canageitem, discount, zone, tempzone As Integer
        Dim svcountervar As Integer
        Dim seproducemodeid As Integer

        sdb44 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 123, 0, 0))
        sdb54 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 156, 0, 0))
        sdbz = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 242, 0, 0))
        sdb163 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 143, 0, 0))
        sdb51 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 169, 0, 0))
        sdb53 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 168, 0, 0))
        svcountervar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 236, 0, 0))
        sdb178 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 238, 0, 0))
        sdb204 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 241, 0, 0))
        sdb12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 160, 0, 0))
        sdb65 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 273, 0, 0))
        sdb171 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 275, 0, 0))
        sdb50 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 288, 0, 0))
        sdb22 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 148, 0, 0))
        sdb58 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 368, 0, 0))
        sdb14 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 144, 0, 0))
        sdb34 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 292, 0, 0))
        seproducemodeid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(libname, 210, 0, 0))

        mapwidth = game.Data.MapObj(0).MapWidth
        mapheight = game.Data.MapObj(0).MapHeight

        movestep = 0

        ' cregime is the id of the regime whose turn it is. cregimeid is column 1 of that regime's
        ' sdb163 row, and it decides below whether location stocks are wiped.
        cregime = game.Data.RegimeObj(game.Data.Turn).id
        cregimeid = CInt(Val(game.Data.StringListObj(sdb163).GetData(0, cregime, 1)))

        ' AI regimes only: the limit items 16 to 22 are raised before capping. The capping loops
        ' below read these items as limits, so larger values mean less produced stock is sold.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then

            For temp1 = 0 To game.Data.LocCounter
                ' Ownership comes from the Regime of the hex under the location, not from the
                ' location itself.
                If game.Data.MapObj(0).HexObj(game.Data.LocObj(temp1).X, game.Data.LocObj(temp1).Y).Regime = game.Data.Turn Then

                    For itemnr = 16 To 22

                        ' Each limit becomes a multiple of its current stock plus a fixed amount.
                        ' Example: item 16 with stock 100 becomes 100*3+2500 = 2800.
                        weight = game.Data.LocObj(temp1).items.list.FindWeight(itemnr, -1, -1, -1, -1, -1)

                        If itemnr = 16 Then
                            weight = weight * 3 + 2500
                        End If
                        If itemnr = 17 Then
                            weight = weight * 3 + 1000
                        End If
                        ' With Designer at 186 or more, item 17 is transformed twice, the second
                        ' step working on the first result: stock 100 gives 1300, then
                        ' 1300*10+10000 = 23000.
                        If itemnr = 17 And CInt(Val(game.Data.Designer)) >= 186 Then
                            weight = weight * 10 + 10000
                        End If

                        If itemnr = 18 Then
                            weight = weight * 3 + 5000
                        End If

                        If itemnr = 19 Then
                            weight = weight * 3 + 9900
                        End If

                        If itemnr = 20 Then
                            weight = weight * 3 + 25000
                        End If

                        ' Item 21 is forced to 0, so the weight > 0 test skips it; item 21 is also
                        ' not among the six limit items used below.
                        If itemnr = 21 Then
                            weight = 0
                        End If

                        If itemnr = 22 Then
                            weight = weight * 3 + 1000
                        End If

                        ' Only positive results are passed to AddWeight, so a result of 0 writes
                        ' nothing.
                        If weight > 0 Then
                            game.Data.LocObj(temp1).items.list.AddWeight(itemnr, weight, 0, 0, 0, 0, 0, True, False, False)
                        End If

                    Next
                End If
            Next

            ' The same boost applies to the regime's SHQ units that are historical (Historical >
            ' -1) and not predefined (PreDef = -1). It uses a factor of 10 and larger constants:
            ' item 20 with stock 5 becomes 5*10+199000 = 199050.
            For temp1 = 0 To game.Data.UnitCounter
                temp2 = game.Data.UnitObj(temp1).Historical
                If temp2 > -1 And game.Data.UnitObj(temp1).PreDef = -1 And game.Data.UnitObj(temp1).Regime = game.Data.Turn Then
                    If game.Data.HistoricalUnitObj(temp2).Type = tHistUnitType.SHQ Then

                        For itemnr = 16 To 22

                            weight = game.Data.UnitObj(temp1).items.list.FindWeight(itemnr, -1, -1, -1, -1, -1)

                            If itemnr = 16 Then
                                weight = weight * 10 + 25000
                            End If
                            If itemnr = 17 Then
                                weight = weight * 10 + 10000
                            End If
                            If itemnr = 18 Then
                                weight = weight * 10 + 50000
                            End If
                            If itemnr = 19 Then
                                weight = weight * 10 + 99000
                            End If
                            If itemnr = 20 Then
                                weight = weight * 10 + 199000
                            End If
                            If itemnr = 21 Then
                                weight = 0
                            End If
                            If itemnr = 22 Then
                                weight = weight * 10 + 10000
                            End If

                            If weight > 0 Then
                                game.Data.UnitObj(temp1).items.list.AddWeight(itemnr, weight, 0, 0, 0, 0, 0, True, False, False)
                            End If

                        Next

                    End If
                End If
            Next

        End If

        ' Capping pass for every location whose hex belongs to the current regime; zone is passed
        ' on to the sale helper.
        For temp1 = 0 To game.Data.LocCounter
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(temp1).X, game.Data.LocObj(temp1).Y).Regime = game.Data.Turn Then

                foundvar = game.Data.FindLibVar("Zones", libname)
                stemp1 = game.Data.MapObj(0).HexObj(game.Data.LocObj(temp1).X, game.Data.LocObj(temp1).Y).GetHexLibVarValue(foundvar)
                zone = stemp1

                ' When the regime's sdb163 column 1 is above 1, the location's items are replaced
                ' by a new ItemList, discarding its stock before the checks below.
                If cregimeid > 1 Then
                    game.Data.LocObj(temp1).items = New ItemList

                End If

                ' Capping requires an item list, a zone above 0, a non-empty list, and a zone
                ' whose sdb44 column 6 equals this location's ID. This is the same test the type
                ' routine uses for its city count.
                If IsNothing(game.Data.LocObj(temp1).items) = False And stemp1 > 0 Then
                    tempzone = CInt(Val(game.Data.StringListObj(sdb44).GetData(0, stemp1, 6)))
                    If game.Data.LocObj(temp1).items.list.Counter > -1 And game.Data.LocObj(temp1).ID = tempzone Then

                        ' HQ is an index into UnitObj; a location without an HQ skips capping
                        ' entirely.
                        foundnumber = game.Data.LocObj(temp1).HQ
                        If foundnumber > -1 Then

                            ' Six fixed pairs of produced item and limit item: 5/20, 7/19, 1/18,
                            ' 10/17, 15/16 and 8/22. The SHQ loop further down caps the same
                            ' pairs.
                            For loopnr = 1 To 6
                                If loopnr = 1 Then
                                    produceitem = 5
                                    canageitem = 20
                                End If
                                If loopnr = 2 Then
                                    produceitem = 7
                                    canageitem = 19
                                End If
                                If loopnr = 3 Then
                                    produceitem = 1
                                    canageitem = 18
                                End If
                                If loopnr = 4 Then
                                    produceitem = 10
                                    canageitem = 17
                                End If
                                If loopnr = 5 Then
                                    produceitem = 15
                                    canageitem = 16
                                End If
                                If loopnr = 6 Then
                                    produceitem = 8
                                    canageitem = 22
                                End If
                                ' movestep keeps the stock before capping so the sold quantity can
                                ' be logged. market keeps the location's own limit from before the
                                ' HQ addition.
                                amount = game.Data.LocObj(temp1).items.list.FindWeight(produceitem, -1, -1, -1, -1, -1)
                                movestep = amount
                                limit = game.Data.LocObj(temp1).items.list.FindWeight(canageitem, -1, -1, -1, -1, -1)
                                market = limit
                                If amount > limit Then
                                    discount = 0

                                    If game.Data.Turn = 2 Then
                                        discount = discount
                                    End If

                                    ' logsum totals LogData3 of the location's type-102 log
                                    ' entries for this limit item; it bounds how much HQ stock may
                                    ' be added to the limit.
                                    logsum = 0
                                    For temp2 = 0 To game.Data.LocObj(temp1).LogCounter
                                        If game.Data.LocObj(temp1).LogType(temp2) = 102 Then
                                            If game.Data.LocObj(temp1).LogData1(temp2) = canageitem Then
                                                logsum += game.Data.LocObj(temp1).LogData3(temp2)
                                            End If
                                        End If
                                    Next



                                    ' discount is the HQ unit's stock of the limit item, cut to
                                    ' logsum unless isFreeProdMode is True. Example: HQ stock 40
                                    ' and logsum 25 give 25 in normal mode and 40 in free mode.
                                    If foundnumber > -1 Then
                                        discount = game.Data.UnitObj(foundnumber).items.list.FindWeight(canageitem, -1, -1, -1, -1, -1)
                                    Else
                                        discount = 0
                                    End If

                                    If discount > logsum And isFreeProdMode = False Then
                                        discount = logsum
                                    End If
                                    ' The effective limit is the location's own limit plus the
                                    ' discount.
                                    limit += discount
                                    If amount > limit Then
                                        ' Stock beyond the raised limit is sold for this location,
                                        ' with unit argument -1 and location index temp1. Example:
                                        ' amount 80, market 30 and discount 25 give a limit of 55,
                                        ' so 25 is sold.
                                        Me.Helper_SaleOfItemByRegime(cregime, zone, produceitem, amount - limit, -1, temp1)

                                        amount = limit
                                        If movestep > amount Then
                                            ' Log 301 records the sold quantity, movestep -
                                            ' amount, which is 80 - 55 = 25 in the example.
                                            game.Data.LocObj(temp1).AddLog(301, produceitem, 0, movestep - amount)
                                        End If
                                        ' The capped amount is written back as the location's
                                        ' stock of the produced item.
                                        game.Data.LocObj(temp1).items.list.Add(produceitem, amount, 0, 0, 0, 0, 0, True, False)

                                        If foundnumber > -1 Then
                                            ' The whole discount is taken from the HQ's limit
                                            ' item, floored at 0; in the example 40 - 25 = 15.
                                            isadd = game.Data.UnitObj(foundnumber).items.list.FindWeight(canageitem, -1, -1, -1, -1, -1)
                                            isadd -= discount
                                            If isadd < 0 Then
                                                isadd = 0
                                            End If
                                            game.Data.UnitObj(foundnumber).items.list.Add(canageitem, isadd, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    Else
                                        ' No sale is needed, so the HQ gives only the part above
                                        ' the location's own limit. Example: amount 50, market 30
                                        ' and HQ stock 40 leave the HQ with 40 - 20 = 20.
                                        isadd = game.Data.UnitObj(foundnumber).items.list.FindWeight(canageitem, -1, -1, -1, -1, -1) - (amount - market)
                                        game.Data.UnitObj(foundnumber).items.list.Add(canageitem, isadd, 0, 0, 0, 0, 0, True, False)
                                    End If
                                    ' The location's type-102 log drops by the part covered from
                                    ' the HQ, amount - market, computed with the capped amount.
                                    ' The sale example gives 25 - (55 - 30) = 0; the no-sale
                                    ' example with logsum 25 gives 25 - 20 = 5.
                                    logsum -= amount - market
                                    game.Data.LocObj(temp1).SetLog(102, canageitem, 0, logsum)

                                    ' The HQ unit's type-101 log for the limit item is reduced by
                                    ' the same amount - market.
                                    logsum = 0
                                    For temp2 = 0 To game.Data.UnitObj(foundnumber).LogCounter
                                        If game.Data.UnitObj(foundnumber).LogType(temp2) = 101 Then
                                            If game.Data.UnitObj(foundnumber).LogData1(temp2) = canageitem Then
                                                logsum += game.Data.UnitObj(foundnumber).LogData3(temp2)
                                            End If
                                        End If
                                    Next
                                    logsum -= amount - market
                                    game.Data.UnitObj(foundnumber).SetLog(101, canageitem, 0, logsum)
                                    ' In this branch the produced stock uses up the whole local
                                    ' limit, so the location's limit item is written as 0.
                                    game.Data.LocObj(temp1).items.list.Add(canageitem, 0, 0, 0, 0, 0, 0, True, False)

                                Else
                                    ' Within the limit, the location keeps its unused headroom as
                                    ' the new limit stock. Example: amount 10 against limit 30
                                    ' leaves 20.
                                    limit -= amount
                                    game.Data.LocObj(temp1).items.list.Add(canageitem, limit, 0, 0, 0, 0, 0, True, False)
                                End If
                            Next

                        End If
                    End If
                End If

            End If
        Next
        ' SHQ units of the current regime that are historical and not predefined cap each produced
        ' item at their own limit stock only. There is no HQ discount, the only log written is
        ' 301, and sales pass the unit index with location -1.
        For temp1 = 0 To game.Data.UnitCounter
            temp2 = game.Data.UnitObj(temp1).Historical
            If temp2 > -1 And game.Data.UnitObj(temp1).PreDef = -1 And game.Data.UnitObj(temp1).Regime = game.Data.Turn Then
                If game.Data.HistoricalUnitObj(temp2).Type = tHistUnitType.SHQ Then

                    foundvar = game.Data.FindLibVar("Zones", libname)
                    stemp1 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(temp1).X, game.Data.UnitObj(temp1).Y).GetHexLibVarValue(foundvar)
                    zone = stemp1
                    ' Example: item 5 stock 70 against item 20 stock 50 sells 20, logs 301 with
                    ' 20, and leaves 50.
                    amount = game.Data.UnitObj(temp1).items.list.FindWeight(5, -1, -1, -1, -1, -1)
                    movestep = amount
                    limit = game.Data.UnitObj(temp1).items.list.FindWeight(20, -1, -1, -1, -1, -1)
                    If amount > limit Then
                        Me.Helper_SaleOfItemByRegime(cregime, zone, 5, amount - limit, temp1, -1)
                        amount = limit
                        limit = 0
                    Else
                        limit -= amount
                    End If
                    If movestep > amount Then
                        game.Data.UnitObj(temp1).AddLog(301, 5, 0, movestep - amount)
                    End If
                    game.Data.UnitObj(temp1).items.list.Add(5, amount, 0, 0, 0, 0, 0, True, False)

                    ' The same steps repeat for the pairs 7/19, 1/18, 10/17, 15/16 and 8/22; each
                    ' block reads and writes only its own pair.
                    amount = game.Data.UnitObj(temp1).items.list.FindWeight(7, -1, -1, -1, -1, -1)
                    movestep = amount
                    limit = game.Data.UnitObj(temp1).items.list.FindWeight(19, -1, -1, -1, -1, -1)
                    If amount > limit Then
                        Me.Helper_SaleOfItemByRegime(cregime, zone, 7, amount - limit, temp1, -1)
                        amount = limit
                        limit = 0
                    Else
                        limit -= amount
                    End If
                    If game.Data.Turn = 2 Then
                        temp1 = temp1
                    End If
                    If movestep > amount Then
                        game.Data.UnitObj(temp1).AddLog(301, 7, 0, movestep - amount)
                    End If
                    game.Data.UnitObj(temp1).items.list.Add(7, amount, 0, 0, 0, 0, 0, True, False)

                    amount = game.Data.UnitObj(temp1).items.list.FindWeight(1, -1, -1, -1, -1, -1)
                    movestep = amount
                    limit = game.Data.UnitObj(temp1).items.list.FindWeight(18, -1, -1, -1, -1, -1)
                    If amount > limit Then
                        Me.Helper_SaleOfItemByRegime(cregime, zone, 1, amount - limit, temp1, -1)
                        amount = limit
                        limit = 0
                    Else
                        limit -= amount
                    End If
                    If movestep > amount Then
                        game.Data.UnitObj(temp1).AddLog(301, 1, 0, movestep - amount)
                    End If
                    game.Data.UnitObj(temp1).items.list.Add(1, amount, 0, 0, 0, 0, 0, True, False)

                    amount = game.Data.UnitObj(temp1).items.list.FindWeight(10, -1, -1, -1, -1, -1)
                    movestep = amount
                    limit = game.Data.UnitObj(temp1).items.list.FindWeight(17, -1, -1, -1, -1, -1)
                    If amount > limit Then
                        Me.Helper_SaleOfItemByRegime(cregime, zone, 10, amount - limit, temp1, -1)
                        amount = limit
                        limit = 0
                    Else
                        limit -= amount
                    End If
                    If movestep > amount Then
                        game.Data.UnitObj(temp1).AddLog(301, 10, 0, movestep - amount)
                    End If
                    game.Data.UnitObj(temp1).items.list.Add(10, amount, 0, 0, 0, 0, 0, True, False)

                    amount = game.Data.UnitObj(temp1).items.list.FindWeight(15, -1, -1, -1, -1, -1)
                    movestep = amount
                    limit = game.Data.UnitObj(temp1).items.list.FindWeight(16, -1, -1, -1, -1, -1)
                    If amount > limit Then
                        Me.Helper_SaleOfItemByRegime(cregime, zone, 15, amount - limit, temp1, -1)
                        amount = limit
                        limit = 0
                    Else
                        limit -= amount
                    End If
                    If movestep > amount Then
                        game.Data.UnitObj(temp1).AddLog(301, 15, 0, movestep - amount)
                    End If
                    game.Data.UnitObj(temp1).items.list.Add(15, amount, 0, 0, 0, 0, 0, True, False)

                    amount = game.Data.UnitObj(temp1).items.list.FindWeight(8, -1, -1, -1, -1, -1)
                    movestep = amount
                    limit = game.Data.UnitObj(temp1).items.list.FindWeight(22, -1, -1, -1, -1, -1)
                    If amount > limit Then
                        Me.Helper_SaleOfItemByRegime(cregime, zone, 8, amount - limit, temp1, -1)
                        amount = limit
                        limit = 0
                    Else
                        limit -= amount
                    End If
                    If movestep > amount Then
                        game.Data.UnitObj(temp1).AddLog(301, 8, 0, movestep - amount)
                    End If
                    game.Data.UnitObj(temp1).items.list.Add(8, amount, 0, 0, 0, 0, 0, True, False)

                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Returns a hex whose "hexname" library value equals id. Types 1 and 2 return the first match
    ''' in scan order, and types 5 to 7 return the best-scored match. Other types, no match, or
    ''' scores that are all 0 return a Coordinate with onmap False.
    ''' </summary>
    Public Function Helper_GetBestHexNameCoord(ByVal id As Integer, ByVal [type] As Integer, ByVal subtype As Integer) As Coordinate
        Dim qx As Coordinate
        Dim qy As Coordinate
        Dim temp1 As Coordinate
        Dim coordnr As Integer
        Dim temp2 As CoordList
        Dim temp3 As Coordinate
        Dim tempvar1 As Integer
        Dim tempvar2 As Integer
        Dim tempindex As Integer
        Dim tempval0 As Integer
        Dim tempval1 As Integer
        Dim tempval2 As Integer
        Dim tempval3 As Integer
        Dim tempval7 As Integer
        Dim tempval8 As Integer
        Dim tempval9 As Integer
        Dim varname As String
        Dim varnr As Integer
        Dim marked As Integer(,)
        temp1.onmap = False

        temp2 = New CoordList

        varname = "hexname"
        varnr = game.Data.FindLibVar(varname, "SE_Data")
        ' marked mirrors the map, with upper bounds MapWidth and MapHeight, so the neighbour walk
        ' can test whether a hex carries the same name.
        ReDim marked(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' The scan runs x outer and y inner over 0..MapWidth and 0..MapHeight inclusive, so the
        ' first coordinate collected has the lowest x and, among those, the lowest y.
        For tempvar1 = 0 To game.Data.MapObj(0).MapWidth
            For tempvar2 = 0 To game.Data.MapObj(0).MapHeight
                tempval9 = game.Data.MapObj(0).HexObj(tempvar1, tempvar2).GetHexLibVarValue(varnr)
                If tempval9 = id Then
                    temp2.AddCoord(tempvar1, tempvar2, 0)
                    marked(tempvar1, tempvar2) = 1
                End If
            Next
        Next
        If [type] = 1 And temp2.counter > -1 Then
            temp1.x = temp2.coord(0).x
            temp1.y = temp2.coord(0).y
            temp1.onmap = True
            Return temp1
        End If
        If [type] = 2 And temp2.counter > -1 Then
            temp1.x = temp2.coord(0).x
            temp1.y = temp2.coord(0).y
            temp1.onmap = True
            Return temp1
        End If
        If [type] = 5 Or [type] = 6 Or [type] = 7 Then
            If temp2.counter > -1 Then
                tempval7 = 0
                tempval8 = 0
                tempindex = -1
                ' Each candidate is scored by walking every path of one to four neighbour steps
                ' over on-map hexes. A path ending on a marked hex adds 200, 150, 100 or 50 for
                ' one, two, three or four steps. Paths may revisit hexes, including the candidate
                ' itself after two steps, so dense clusters of same-name hexes score highest.
                For coordnr = 0 To temp2.counter
                    tempval7 = 0
                    tempval0 = 1
                    Do
                        ' HexNeighbour is called with directions 1 to 6; a result with onmap False
                        ' ends that branch of the walk.
                        temp1 = game.HandyFunctionsObj.HexNeighbour(temp2.coord(coordnr).x, temp2.coord(coordnr).y, 0, tempval0)
                        If temp1.onmap = True Then
                            If marked(temp1.x, temp1.y) = 1 Then
                                tempval7 += 200
                            End If
                            tempval1 = 1
                            Do
                                qy = game.HandyFunctionsObj.HexNeighbour(temp1.x, temp1.y, 0, tempval1)
                                If qy.onmap = True Then
                                    If marked(qy.x, qy.y) = 1 Then
                                        tempval7 += 150
                                    End If
                                    tempval3 = 1
                                    Do
                                        qx = game.HandyFunctionsObj.HexNeighbour(qy.x, qy.y, 0, tempval3)
                                        If qx.onmap = True Then
                                            If marked(qx.x, qx.y) = 1 Then
                                                tempval7 += 100
                                            End If
                                            tempval2 = 1
                                            Do
                                                temp3 = game.HandyFunctionsObj.HexNeighbour(qx.x, qx.y, 0, tempval2)
                                                If temp3.onmap = True Then
                                                    If marked(temp3.x, temp3.y) = 1 Then
                                                        tempval7 += 50
                                                    End If
                                                End If
                                                tempval2 += 1
                                            Loop While tempval2 <= 6
                                        End If
                                        tempval3 += 1
                                    Loop While tempval3 <= 6
                                End If
                                tempval1 += 1
                            Loop While tempval1 <= 6
                        End If
                        tempval0 += 1
                    Loop While tempval0 <= 6
                    ' Penalties divide the score and compound: low MaxRecon against RuleVar(8) by
                    ' 3, a river on side 0 or 3 by 6, a river on side 1, 2, 4 or 5 by 3, and each
                    ' special sprite by 3. The Double result is rounded back into the Integer, so
                    ' 900 becomes 300 and then 50 with a side-3 river, and 250/3 becomes 83.
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).MaxRecon < game.Data.RuleVar(8) Then
                        tempval7 = tempval7 / 3
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).RiverType(3) > -1 Then
                        tempval7 = tempval7 / 6
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).RiverType(0) > -1 Then
                        tempval7 = tempval7 / 6
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).RiverType(1) > -1 Then
                        tempval7 = tempval7 / 3
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).RiverType(2) > -1 Then
                        tempval7 = tempval7 / 3
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).RiverType(4) > -1 Then
                        tempval7 = tempval7 / 3
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).RiverType(5) > -1 Then
                        tempval7 = tempval7 / 3
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).SpecialSprite > -1 Then
                        tempval7 = tempval7 / 3
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).SpecialSprite2 > -1 Then
                        tempval7 = tempval7 / 3
                    End If
                    If game.Data.MapObj(0).HexObj(temp2.coord(coordnr).x, temp2.coord(coordnr).y).SpecialSprite3 > -1 Then
                        tempval7 = tempval7 / 3
                    End If
                    ' Only a strictly greater score wins, so ties keep the earlier candidate and a
                    ' score of 0 is never chosen.
                    If tempval7 > tempval8 Then
                        tempval8 = tempval7
                        tempindex = coordnr
                    End If
                Next
                ' tempindex stays -1 when every score is 0, and the method then falls through to
                ' return onmap False.
                If tempindex > -1 Then
                    temp1.x = temp2.coord(tempindex).x
                    temp1.y = temp2.coord(tempindex).y
                    temp1.onmap = True
                    Return temp1
                End If
            End If
        End If
        temp1.onmap = False
        Return temp1
    End Function


End Class
