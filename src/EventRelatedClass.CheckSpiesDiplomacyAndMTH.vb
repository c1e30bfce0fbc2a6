' Answers event and script queries with integers computed from stringlists and live game state.
' Each stringlist is found by library name and number through CheckStringlistID, then
' GetStringListByID. The checks return 1 or 0 for yes or no, or else an id, a count, a percentage
' or a coordinate packed as X*1000+Y. Random choices go through SimpleList weights, and choices
' tied to trades are seeded from turn and round so that repeated calls within the same turn give
' the same pick. helper_GetZoneNeighbourSlots yields row indices into the map-data list, so the
' code reads neighbour columns with Data(row, col) and never by id. CheckMTHAuction reuses
' CheckTradeHouseBorders mode 2 as its permission test.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Adds up the "spies" values that regId has stored against every location whose column 8 holds
    ''' tarRegId. GetData3 matches columns 0, 1 and 2 and returns column 3. Example: tarRegId owns
    ''' locations 5 and 9, with 3 and 4 spies recorded for regId, giving 7. If tarRegId owns no
    ''' location, the result is 0.
    ''' </summary>
    Public Function CheckHardcoded_TotalSpies(ByVal regId As Integer, ByVal tarRegId As Integer) As Integer
        Dim locId As Integer
        Dim regId2 As Integer
        Dim spies As Integer
        Dim slId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 288, 0, 0))
        Dim slLocs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        Dim x As Integer = 0
        Dim spies2 As Integer
        ' Column 8 of each location row is compared with the target regime id, and column 0 gives
        ' the location id used as the lookup key.
        For i = 0 To game.Data.StringListObj(slLocs).Length
            regId2 = Val(game.Data.StringListObj(slLocs).Data(i, 8))
            If regId2 = tarRegId Then
                locId = Val(game.Data.StringListObj(slLocs).Data(i, 0))
                ' The key order is (regId, locId, "spies"), so the figures belong to the observing
                ' regime, not the target.
                spies2 = Val(game.Data.StringListObj(slId).GetData3(0, regId, 1, locId, 2, "spies", 3))
                x += spies2
            End If
        Next

        Return x
    End Function

    ''' <summary>
    ''' Returns 100 unless three conditions all hold: the target regime's column 1 equals 1, its
    ''' column 13 gives a positive region id, and the war entry is positive. In that case the result
    ''' is read from the region's row in list 408.
    ''' </summary>
    Public Function CheckHardcoded_DiplomaticModifier(ByVal regId As Integer, ByVal tarRegId As Integer) As Integer
        Dim x, i As Integer
        Dim sl As Integer
        Dim regionId As Integer
        Dim slla As Integer
        Dim slreg As Integer
        Dim slreg_loc As Integer

        slla = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0)) '   is at war with
        sl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) ' Locations
        slreg = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0)) ' Regimes
        slreg_loc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 408, 0, 0)) ' MilitarySuccess Of Regime


        regionId = Val(game.Data.StringListObj(slreg).GetData(0, tarRegId, 13)) ' Get Major Region based on trgRegId

        ' The key order is (tarRegId, regId, "aiStoryMode"), and the positive value returned also
        ' serves as a column index below.
        Dim atWar As Integer = Val(game.Data.StringListObj(slla).GetData3(0, tarRegId, 1, regId, 2, "aiStoryMode", 3)) ' check if regId is at war with tarRegId

        Dim mainResult As Integer = 100
        i = Val(game.Data.StringListObj(slreg).GetData(0, tarRegId, 1))
        ' The war value picks the column of the region row. Example: atWar 3 and regionId 12
        ' return column 3 of row 12 in list 408.
        If i = 1 AndAlso regionId > 0 And atWar > 0 Then
            mainResult = Val(game.Data.StringListObj(slreg_loc).GetData(0, regionId, atWar))
        End If

        Return mainResult

    End Function

    ''' <summary>
    ''' Returns 1 when list 376 has a row whose column 0 is charId and column 1 is featId, else 0.
    ''' FindRow2 reports a miss as -1.
    ''' </summary>
    Public Function CheckHardHasFeat(ByVal charId As Integer, ByVal featId As Integer) As Integer
        Dim tmpStringList As Integer

        tmpStringList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))
        Dim X As Integer = game.Data.StringListObj(tmpStringList).FindRow2(0, charId, 1, featId)
        If X > -1 Then Return 1

        Return 0
    End Function

    ''' <summary>
    ''' Works like CheckHardHasFeat but searches list 388, keyed by regime id instead of character
    ''' id.
    ''' </summary>
    Public Function CheckHardHasRegimeFeat(ByVal regId As Integer, ByVal featId As Integer) As Integer
        Dim tmpStringList As Integer

        tmpStringList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 388, 0, 0))
        Dim X As Integer = game.Data.StringListObj(tmpStringList).FindRow2(0, regId, 1, featId)
        If X > -1 Then Return 1

        Return 0
    End Function

    ''' <summary>
    ''' Picks a region id at random for regId, weighted by population. Candidates come from
    ''' locations owned by regId (column 8) whose population is positive, whose region id (column 6)
    ''' is positive, and whose region location hex is controlled by that regime. Returns 0 when
    ''' nothing qualifies.
    ''' </summary>
    Public Function CheckLocIDofRegimeId(ByVal regId As Integer, ByVal mode As Integer) As Integer
        Dim sl As Integer
        Dim sl2 As Integer
        Dim locId As Integer
        Dim pop As Integer
        Dim regionId As Integer
        Dim regimeStatus As Integer

        sl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) ' Get StringlistID
        sl2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0)) ' Demographic Data of Location

        Dim tmpRegimeId As Integer = -1
        Dim sl3 As New SimpleList


        For i = 0 To game.Data.StringListObj(sl).Length
            tmpRegimeId = Val(game.Data.StringListObj(sl).Data(i, 8))
            If tmpRegimeId = regId Then
                locId = Val(game.Data.StringListObj(sl).Data(i, 0))
                regionId = Val(game.Data.StringListObj(sl).Data(i, 6))
                ' Population comes from the demographic list, keyed by (locId, "pop").
                pop = Val(game.Data.StringListObj(sl2).GetData2(0, locId, 1, "pop", 2))

                ' GetRegimeByID turns the id into a regime slot index, which is the form stored in
                ' the map hex Regime field compared below.
                regimeStatus = game.HandyFunctionsObj.GetRegimeByID(tmpRegimeId)

                If regimeStatus > -1 AndAlso regionId > 0 And pop > 0 Then
                    ' The region id is resolved through GetLocationByID, so a region id must also
                    ' exist as a location id for its hex to be checked.
                    Dim locSlot As Integer = game.HandyFunctionsObj.GetLocationByID(regionId)

                    If game.Data.MapObj(0).HexObj(game.Data.LocObj(locSlot).X, game.Data.LocObj(locSlot).Y).Regime = regimeStatus Then
                        ' The population figure is passed as the weight of this region id.
                        sl3.AddWeight(regionId, pop, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            End If
        Next

        ' A Counter of -1 means no location qualified.
        If sl3.Counter < 0 Then Return 0

        tmpRegimeId = sl3.GetRandomIdbasedOnWeight

        Return tmpRegimeId
    End Function

    ''' <summary>
    ''' Counts the other regimes that hold three things toward regId. Their regime-list column 1
    ''' equals 1, their RegimeRel toward regId's slot is 0, and their "dipClear" entry keyed (their
    ''' id, regId) is positive. Returns 0 if regId does not resolve to a regime.
    ''' </summary>
    Public Function CheckAtWarWithMajor(ByVal regId As Integer) As Integer
        Dim sl As Integer
        Dim sl3 As Integer
        Dim sl4 As Integer
        Dim sl5 As Integer
        Dim tmpRegimeId As Integer
        Dim regimeId As Integer
        Dim regimeStatus As Integer
        Dim rel As Integer

        sl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) 'Mapdata
        sl3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0)) ' Get Index of regime Stringlists
        sl4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0)) ' Demographic Data of Location
        sl5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0)) 'Is At War With

        Dim result As Integer = 0
        tmpRegimeId = game.HandyFunctionsObj.GetRegimeByID(regId)
        If tmpRegimeId < 0 Then Return result

        ' Slots run from 0 through RegimeCounter inclusive, and the caller's own slot is skipped
        ' so a regime never counts itself.
        For i = 0 To game.Data.RegimeCounter
            If i = tmpRegimeId Then Continue For
            regimeStatus = Val(game.Data.StringListObj(sl3).GetData(0, game.Data.RegimeObj(i).id, 1))
            If regimeStatus <> 1 Then Continue For
            ' Other regimes are addressed by RegimeObj(i).id in the stringlists, but by slot in
            ' RegimeRel.
            rel = Val(game.Data.StringListObj(sl5).GetData3(0, game.Data.RegimeObj(i).id, 1, regId, 2, "dipClear", 3))

            If game.Data.RegimeObj(i).RegimeRel(tmpRegimeId) = 0 AndAlso rel > 0 Then

                result += 1
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Packs the location's hex as X*1000+Y, for example X 12 and Y 34 give 12034. Callers unpack
    ''' it with integer division and Mod 1000, which assumes Y stays below 1000. An unknown id
    ''' returns 0.
    ''' </summary>
    Public Function CheckCoordOfLocId(ByVal locId As Integer) As Integer
        Dim locSlot As Integer = game.HandyFunctionsObj.GetLocationByID(locId)

        If locSlot < 0 Then Return 0
        Dim result As Integer = game.Data.LocObj(locSlot).X * 1000 + game.Data.LocObj(locSlot).Y

        Return result
    End Function

    ''' <summary>
    ''' Chooses a leader for a trade in two phases. The first gathers location ids of type-1
    ''' locations next to the trade's type-2 zones that the regime of the current turn controls. The
    ''' second collects that regime's characters who fit and lack withoutFeatId. One is then
    ''' returned by a seeded weighted pick.
    ''' </summary>
    Public Function CheckRandomLeaderForMTH(ByVal tradeId As Integer, ByVal withoutFeatId As Integer, ByVal dat3 As Integer) As Integer

        Dim sl As Integer
        Dim sl3 As Integer
        Dim sl4 As Integer
        Dim sl5 As Integer
        Dim sl6 As Integer
        Dim charId As Integer
        Dim neighbourSlots As SimpleList
        Dim regionId As Integer

        Dim slMain As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0)) ' CharData
        sl3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0)) ' char_hasFeats
        sl4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0)) ' Get Index of regime Stringlists
        sl5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) 'Mapdata
        sl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0)) ' TradeData
        sl6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0)) ' Trade_RequiredBuildings
        Dim slRB As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0)) ' Trade_RequiredBuildings
        Dim slTrade As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0)) ' TradeData

        Dim checkLib As Integer = game.Data.FindLibVar("Zones", "SE_Data")

        regionId = 0

        Dim sl7 As New SimpleList()
        Dim curTradeId As Integer
        Dim locId As Integer
        Dim type As Integer
        Dim ctrlRegId As Integer

        ' Trade-data rows hold the location id in column 0 and the trade id in column 1. A trade
        ' may appear on several rows.
        For i = 0 To game.Data.StringListObj(sl).Length
            curTradeId = Val(game.Data.StringListObj(sl).Data(i, 1))


            If curTradeId = tradeId Then
                locId = Val(game.Data.StringListObj(sl).Data(i, 0))
                ' The FindRow test makes sure the location exists in the map data before its type
                ' in column 1 is read.
                If game.Data.StringListObj(sl5).FindRow(0, locId) > -1 Then
                    type = Val(game.Data.StringListObj(sl5).GetData(0, locId, 1))

                    If type = 2 Then  ' A zone can never build trading buildings, so get neighbours!
                        neighbourSlots = helper_GetZoneNeighbourSlots(locId)
                        For s = 0 To neighbourSlots.Counter
                            ' neighbourSlots.Id values are map-data row indices, so columns are
                            ' read by row rather than looked up by id.
                            type = Val(game.Data.StringListObj(sl5).Data(neighbourSlots.Id(s), 1))
                            If type = 1 Then
                                ctrlRegId = Val(game.Data.StringListObj(sl5).Data(neighbourSlots.Id(s), 8))
                                ' Only locations whose column 8 equals the id of the regime whose
                                ' turn it is are kept.
                                If ctrlRegId = game.Data.RegimeObj(game.Data.Turn).id Then
                                    ' The neighbour's location id (column 0) is stored, to be
                                    ' matched later against a character's column 7.
                                    sl7.AddWeight(Val(game.Data.StringListObj(sl5).Data(neighbourSlots.Id(s), 0)), 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If

                        Next

                    End If
                End If
            End If
        Next

        Dim sl2 As New SimpleList()

        Dim cnt As Integer

        Dim charCtrl As Integer
        Dim regimeId As Integer
        Dim charRegion As Integer
        Dim allowed As Boolean
        Dim feat As Integer

        For i = 0 To game.Data.StringListObj(slMain).Length
            charId = Val(game.Data.StringListObj(slMain).Data(i, 0))
            charRegion = Val(game.Data.StringListObj(slMain).Data(i, 6))
            regimeId = Val(game.Data.StringListObj(slMain).Data(i, 7))
            charCtrl = Val(game.Data.StringListObj(slMain).Data(i, 5))

            ' Character column 5 must be the current-turn regime id. Columns 6 and 7 are held in
            ' charRegion and regimeId.
            If charCtrl = game.Data.RegimeObj(game.Data.Turn).id Then
                allowed = False
                If charRegion = 4 Then allowed = True
                ' A column-6 value of 4 qualifies on its own. A value of 10 qualifies only when
                ' the column-7 value is one of the location ids gathered above.
                If charRegion = 10 AndAlso sl7.FindNr(regimeId, -1, -1, -1, -1, -1) > -1 Then allowed = True

                If allowed = True Then
                    ' FindRow2 returns -1 when the character has no row for withoutFeatId, so only
                    ' characters without that feat are added.
                    feat = Val(game.Data.StringListObj(sl3).FindRow2(0, charId, 1, withoutFeatId))

                    ' Each candidate gets the same weight, 100, so the pick is uniform among them.
                    If feat = -1 Then sl2.Add(charId, 100, 0, 0, 0, 0, 0, True, False)

                End If
            End If
        Next

        ' Example seed: trade 7 on turn 2 of round 5 gives 70 + 2 + 15000 = 15072. The same trade
        ' in the same turn and round therefore draws the same character.
        Dim seed As Integer = tradeId * 10 + game.Data.Turn + game.Data.Round * 3000


        Return sl2.GetRandomIdbasedOnWeightWithSeed(seed)
    End Function

    ''' <summary>
    ''' Returns the id of the first character row whose column 5 equals the current-turn regime id
    ''' and whose column 8 equals 21, else 0. With several matches, row order decides.
    ''' </summary>
    Public Function CheckComputerLeader() As Integer
        Dim cnt As Integer
        Dim charId As Integer

        Dim sl As Integer
        Dim sl3 As Integer
        Dim sl4 As Integer
        Dim sl5 As Integer
        Dim type As Integer
        Dim regimeId As Integer
        Dim sl2 As Integer
        Dim sl6 As Integer

        Dim slMain As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0)) ' CharData
        sl3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0)) ' char_hasFeats
        sl4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0)) ' Get Index of regime Stringlists
        sl5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) 'Mapdata
        sl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0)) ' TradeData
        sl6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0)) ' Trade_RequiredBuildings
        Dim slRB As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0)) ' Trade_RequiredBuildings
        sl2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0)) ' TradeData


        For i = 0 To game.Data.StringListObj(slMain).Length
            charId = Val(game.Data.StringListObj(slMain).Data(i, 0))
            regimeId = Val(game.Data.StringListObj(slMain).Data(i, 8))
            type = Val(game.Data.StringListObj(slMain).Data(i, 5))

            If type = game.Data.RegimeObj(game.Data.Turn).id AndAlso regimeId = 21 Then
                Return charId
            End If
        Next

        Return 0
    End Function


    Public Function CheckTradeHouseBorders(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal mode As Integer) As Integer
        ' mode 1    : dat1 = trade -> returns 1 if region borders region on slot of trade with trade
        ' mode 2    : dat1 = trade, dat2 = regimeId -> returns 1 if trade is allowed for regime
        ' mode 3    : dat1 = locId, dat2 = regimeId -> returns tradeId if trade house is allowed for regime
        ' mode 4    : dat1 = tradeId, dat2 = regimeId -> returns the Percentage of tradeHouseLevel of tradeHouse for Regime
        ' mode 5    : dat1 = tradeId, dat2 = regimeId -> returns one random slotId where tradeHouse can be build by regimeId
        '           For map demand AI
        ' mode 6    : dat1 = loc slotId -> returns 1 if trade house can be build at locId
        ' mode 7    : dat1 = locId -> returns tradeId of random trade within zone available to build
        ' mode 8    : example: dat2 = regimeId -> returns the tradeId of a trade which can be build
        ' mode 9    : example: dat2 = regimeId -> returns a bool

        'For rebuilding only simply, also for AI!!
        ' mode 10    : dat1 = slotId -> returns 1 if one ore more maritime ports can be build around sea slotId
        ' mode 11   : example: dat2 = regimeId -> returns the number of trade houses allowed to build by regimeId

        ' mode 13   : example: dat1 = locId, dat2 = regimeId -> returns tradeId for buildup trade houses!
        ' mode 17   : example: dat1 = locId, dat2 = regimeId -> returns tradeId for buildup aequator trade houses by AI!

        Dim locSlotId As Integer
        ' In the code below, locSlotId and regionSlotId simply hold dat1 and dat2 as mapped by
        ' mode, whatever their names suggest. In several modes regionSlotId carries a regime id.
        Dim regionSlotId As Integer

        Dim tradeId As Integer
        Dim regimeId As Integer
        Dim tradeType As Integer

        Dim locId As Integer
        Dim locId2 As Integer
        Dim regionId As Integer

        Dim tradeId2 As Integer
        Dim regimeId2 As Integer

        Dim okMode As Integer
        Dim regimeSlot As Integer

        Dim cnt As Integer
        Dim cnt2 As Integer
        Dim sla As Integer
        Dim slb As Integer

        Dim dataLocSlot As Integer
        Dim data As Integer
        Dim dataText As String

        Dim locTradeId As Integer
        Dim neighbourSlots As SimpleList

        Dim seed As Integer
        ' Modes 1, 5 and 11 map their arguments the same way as modes 2 and 4. Modes 8 and 9 set
        ' locId to -1, but their loops overwrite it. Any other mode, such as 10, keeps the Integer
        ' default of 0 in these locals.
        If mode = 1 Or mode = 5 Or mode = 11 Then
            locSlotId = dat1
            regionSlotId = dat2
        ElseIf mode = 2 Or mode = 4 Then
            locSlotId = dat1
            regionSlotId = dat2
        ElseIf mode = 3 Or mode = 6 Or mode = 7 Or mode = 13 Or mode = 17 Then
            locId = dat1
            regionSlotId = dat2
        ElseIf mode = 8 Or mode = 9 Then
            locId = -1
            regionSlotId = dat2
        End If

        ' Example seed: dat1 3, dat2 15, turn 1 and round 4 give 300 + 15 + 1 + 100000 = 100316.
        ' Seeded picks therefore repeat for the same arguments within one turn.
        seed = dat1 * 100 + dat2 + game.Data.Turn + game.Data.Round * 25000

        ' The regime slot is used only by the AI shortcut in modes 2 and 3.
        regimeSlot = game.HandyFunctionsObj.GetRegimeByID(regionSlotId)

        cnt = 0

        sla = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) 'Mapdata

        slb = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0)) ' TradeData
        Dim slc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0)) ' Trade_RequiredBuildings
        Dim sld As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0)) ' Trade_RequiredBuildings
        Dim sle As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0)) ' TradeData


        ' Mode 1 looks at each trade-data row for trade dat1 and takes column 0 as a location. If
        ' that location is a type-2 zone and any type-1 neighbour has column 8 equal to dat2, cnt
        ' becomes 1. It stays 1 for the rest of the scan, and the fallthrough return at the end
        ' reports it.
        If mode = 1 Then
            For i = 0 To game.Data.StringListObj(slb).Length
                tradeId = Val(game.Data.StringListObj(slb).Data(i, 1))
                If tradeId = locSlotId Then
                    tradeId2 = Val(game.Data.StringListObj(slb).Data(i, 0))
                    If game.Data.StringListObj(sla).FindRow(0, tradeId2) > -1 Then
                        tradeType = Val(game.Data.StringListObj(sla).GetData(0, tradeId2, 1))
                        If tradeType = 2 Then
                            neighbourSlots = helper_GetZoneNeighbourSlots(tradeId2)
                            For j = 0 To neighbourSlots.Counter
                                tradeType = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(j), 1))
                                If tradeType = 1 Then
                                    regimeId = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(j), 8))
                                    If regimeId = regionSlotId Then
                                        cnt = 1
                                    End If
                                End If
                            Next

                        End If
                    End If

                End If
            Next


        End If


        If mode = 2 Then
            ' AI-controlled regimes are granted mode 2 without consulting the table.
            If game.Data.RegimeObj(regimeSlot).AI = True Then Return 1

            ' The rows scanned in mode 2 hold location or trade in column 0, trade or regime in
            ' column 1, a key in column 2 and a value in column 3. Access needs column 1 equal to
            ' dat2, a "comm" key in any letter case and a positive value. A dat1 of -1 matches any
            ' column 0.
            For i = 0 To game.Data.StringListObj(slc).Length
                locTradeId = Val(game.Data.StringListObj(slc).Data(i, 0))
                tradeId = Val(game.Data.StringListObj(slc).Data(i, 1))
                If locTradeId = locSlotId Or locSlotId = -1 Then
                    If tradeId = regionSlotId Then
                        dataText = game.Data.StringListObj(slc).Data(i, 2).ToLower
                        If dataText = "comm" Then
                            data = Val(game.Data.StringListObj(slc).Data(i, 3))
                            If data > 0 Then
                                cnt = 1
                            End If
                        End If
                    End If
                End If
            Next
        End If

        If mode = 3 Or mode = 13 Then
            ' Modes 3 and 13 read the trade id of location dat1 from trade-data column 1. A value
            ' of 0 or below leaves cnt at 0.
            locSlotId = Val(game.Data.StringListObj(slb).GetData(0, locId, 1))
            If locSlotId > 0 Then
                ' Mode 13 returns the trade id without any permission check. Mode 3 returns it at
                ' once only for AI regimes.
                If mode = 13 Then Return locSlotId
                If game.Data.RegimeObj(regimeSlot).AI = True Then Return locSlotId

                For i = 0 To game.Data.StringListObj(slc).Length
                    locTradeId = Val(game.Data.StringListObj(slc).Data(i, 0))
                    tradeId = Val(game.Data.StringListObj(slc).Data(i, 1))
                    If locTradeId = locSlotId Or locSlotId = -1 Then
                        If tradeId = regionSlotId Then
                            dataText = game.Data.StringListObj(slc).Data(i, 2).ToLower
                            If dataText = "comm" Then
                                data = Val(game.Data.StringListObj(slc).Data(i, 3))
                                If data > 0 Then
                                    ' For a human regime, mode 3 returns the trade id only when a
                                    ' positive "comm" row exists for (trade, dat2). Otherwise it
                                    ' returns 0.
                                    cnt = locSlotId
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' Mode 4 walks list 252 (trade id in column 0), either for trade dat1 or for every trade
        ' when dat1 is -1. It returns the highest stock percentage, where 100 means the stock
        ' equals twice totalStock. Trades whose totalStock is not positive are skipped, which
        ' avoids division by zero.
        If mode = 4 Then
            'for Map demand
            Dim x As Integer
            Dim totalStock As Integer
            Dim stock As Integer
            Dim totalStockNeeded As Integer
            Dim percent As Integer

            totalStockNeeded = 0
            For i = 0 To game.Data.StringListObj(sle).Length
                tradeId = Val(game.Data.StringListObj(sle).Data(i, 0))
                If tradeId = dat1 Or dat1 = -1 Then
                    totalStock = Val(game.Data.StringListObj(sld).GetData2(0, tradeId, 1, "totalStock", 2))
                    stock = Val(game.Data.StringListObj(slc).GetData3(0, tradeId, 1, dat2, 2, "stock", 3))

                    If totalStock > 0 Then
                        ' The / operator yields a Double that is rounded on assignment. Example:
                        ' stock 25 and totalStock 40 give 2500 / 80 = 31.25, stored as 31.
                        percent = (stock * 100) / (totalStock * 2)
                        If percent > totalStockNeeded Then totalStockNeeded = percent
                    End If

                End If

            Next

            Return totalStockNeeded

        End If

        ' Mode 5 follows the same zone-neighbour walk as mode 1. Instead of a flag, it collects
        ' the map-data row indices of type-1 neighbours owned by dat2 and returns one by a seeded
        ' pick. It returns 0 when none qualify.
        If mode = 5 Then
            'for Map Demand AI
            Dim sl As New SimpleList
            Dim s As Integer

            For i = 0 To game.Data.StringListObj(slb).Length
                regionId = Val(game.Data.StringListObj(slb).Data(i, 1))
                If regionId = locSlotId Then
                    locId = Val(game.Data.StringListObj(slb).Data(i, 0))
                    If game.Data.StringListObj(sla).FindRow(0, locId) > -1 Then
                        cnt2 = Val(game.Data.StringListObj(sla).GetData(0, locId, 1))
                        If cnt2 = 2 Then
                            neighbourSlots = helper_GetZoneNeighbourSlots(locId)
                            For j = 0 To neighbourSlots.Counter
                                cnt2 = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(j), 1))
                                If cnt2 = 1 Then
                                    s = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(j), 8))
                                    If s = regionSlotId Then
                                        sl.AddWeight(neighbourSlots.Id(j), 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            Next

                        End If
                    End If
                End If
            Next

            If sl.Counter > -1 Then
                Return sl.GetRandomIdbasedOnWeightWithSeed(seed)
            End If

            Return 0
        End If

        ' Mode 11 adds the location of every trade-data row for trade dat1 to a list. Since
        ' Counter is the last index, Counter + 1 is the number of entries held.
        If mode = 11 Then
            'for Map Demand AI -> Check number of trade houses to build
            Dim sl As New SimpleList

            For i = 0 To game.Data.StringListObj(slb).Length
                locTradeId = Val(game.Data.StringListObj(slb).Data(i, 0))
                regionId = Val(game.Data.StringListObj(slb).Data(i, 1))
                If regionId = locSlotId Then
                    sl.AddWeight(locTradeId, 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next

            If sl.Counter > -1 Then
                Return sl.Counter + 1
            End If

            Return 0

        End If

        ' Mode 8 goes through map rows owned by dat2 in table order. It returns the trade id of
        ' the first neighbouring type-2 zone that has a positive trade id. The result is
        ' deterministic and involves no seed.
        If mode = 8 Then
            'for AI and map demand: returns the trade of a tradehouse that can be build
            For i = 0 To game.Data.StringListObj(sla).Length
                locId = Val(game.Data.StringListObj(sla).Data(i, 0))
                regionId = Val(game.Data.StringListObj(sla).Data(i, 8))
                If regionId = regionSlotId Then
                    neighbourSlots = helper_GetZoneNeighbourSlots(locId)
                    For j = 0 To neighbourSlots.Counter
                        locSlotId = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(j), 0))
                        cnt2 = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(j), 1))
                        If cnt2 = 2 Then
                            cnt = Val(game.Data.StringListObj(slb).GetData(0, locSlotId, 1))
                            If cnt > 0 Then
                                Return cnt
                            End If
                        End If
                    Next

                End If
            Next

            Return 0
        End If
        If mode = 10 Then
            Dim zone As CoordList

            ' Mode 10 hands the sea slot to Maritime_Ports_MakeShift_Around_Sea and answers 1 when
            ' the returned CoordList holds at least one entry.
            zone = Maritime_Ports_MakeShift_Around_Sea(dat1)
            If zone.counter > -1 Then Return 1

            Return 0
        End If

        ' Mode 9 returns 1 only if dat2 owns some location with a neighbouring type-2 zone and
        ' none of those zones has a positive trade id. The first zone found with a trade ends the
        ' check with 0.
        If mode = 9 Then
            Dim allowed As Boolean

            allowed = False

            For i = 0 To game.Data.StringListObj(sla).Length
                locId = Val(game.Data.StringListObj(sla).Data(i, 0))
                regionId = Val(game.Data.StringListObj(sla).Data(i, 8))
                If regionId = regionSlotId Then
                    neighbourSlots = helper_GetZoneNeighbourSlots(locId)
                    For j = 0 To neighbourSlots.Counter
                        locSlotId = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(j), 0))
                        cnt2 = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(j), 1))
                        If cnt2 = 2 Then
                            allowed = True
                            cnt = Val(game.Data.StringListObj(slb).GetData(0, locSlotId, 1))
                            If cnt > 0 Then
                                Return 0
                            End If
                        End If
                    Next
                End If
            Next

            If allowed = True Then Return 1

            Return 0
        End If

        If mode = 6 Then
            'for Map Demand AI
            cnt = Val(game.Data.StringListObj(sla).GetData(0, dat1, 1))
            If cnt = 2 Then
                Return 1
            End If

            Return 0
        End If

        If mode = 7 Then
            'for Map Demand AI

            Dim s As Integer
            Dim weight As Integer

            ' When locId is itself a zone, mode 7 returns that zone's own trade id, or 0, without
            ' any random choice.
            cnt = Val(game.Data.StringListObj(sla).GetData(0, locId, 1))
            If cnt = 2 Then
                tradeId2 = Val(game.Data.StringListObj(slb).GetData(0, locId, 1))
                If tradeId2 > 0 Then Return tradeId2

                Return 0
            End If

            neighbourSlots = helper_GetZoneNeighbourSlots(locId)
            Dim sl As New SimpleList()
            For i = 0 To neighbourSlots.Counter
                locId2 = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(i), 0))
                cnt2 = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(i), 1))
                If cnt2 = 2 Then
                    tradeId2 = Val(game.Data.StringListObj(slb).GetData(0, locId2, 1))
                    If tradeId2 > 0 Then
                        ' Each trade's weight is its column-1 value in list 252 plus 10. For
                        ' example, a value of 5 gives 15, so a column value of 0 still yields
                        ' weight 10.
                        weight = Val(game.Data.StringListObj(sle).GetData(0, tradeId2, 1)) + 10
                        sl.AddWeight(tradeId2, weight, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            Next

            If sl.Counter > -1 Then

                Return sl.GetRandomIdbasedOnWeightWithSeed(seed)

            End If


            Return 0
        End If

        If mode = 17 Then
            'for Map Demand AI

            Dim s As Integer
            Dim weight As Integer

            ' Mode 17 is mode 7 with two changes. A location that is itself a zone yields 0, and a
            ' neighbouring trade counts only when its "comm" entry for (trade, dat2) is positive.
            ' There is no AI shortcut here as there is in mode 3.
            cnt = Val(game.Data.StringListObj(sla).GetData(0, locId, 1))
            If cnt = 2 Then

                Return 0
            End If

            neighbourSlots = helper_GetZoneNeighbourSlots(locId)
            Dim sl3 As New SimpleList()
            For i = 0 To neighbourSlots.Counter
                locId2 = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(i), 0))
                cnt2 = Val(game.Data.StringListObj(sla).Data(neighbourSlots.Id(i), 1))
                If cnt2 = 2 Then
                    tradeId2 = Val(game.Data.StringListObj(slb).GetData(0, locId2, 1))
                    If tradeId2 > 0 Then
                        cnt = Val(game.Data.StringListObj(slc).GetData3(0, tradeId2, 1, regionSlotId, 2, "comm", 3))
                        If cnt > 0 Then
                            weight = Val(game.Data.StringListObj(sle).GetData(0, tradeId2, 1)) + 10
                            sl3.AddWeight(tradeId2, weight, 0, 0, 0, 0, 0, True, False, False)
                        End If

                    End If
                End If
            Next

            If sl3.Counter > -1 Then

                Return sl3.GetRandomIdbasedOnWeightWithSeed(seed)

            End If


            Return 0
        End If

        ' Only modes 1, 2 and 3 reach this line, and they return cnt. A mode not handled above
        ' also ends here and returns 0.
        Return cnt
    End Function

    ''' <summary>
    ''' Scans the SE_Navy list 556 for rows with a positive column 7. It returns 1 at the first such
    ''' row, not already claimed by the current-turn regime in list 557, whose column 3 equals dat1
    ''' and whose type test passes. Otherwise it returns 0.
    ''' </summary>
    Public Function CheckMTHAuction(ByVal dat1 As Integer, ByVal dat2 As Integer, Optional ByVal dat3 As Integer = -1) As Integer
        ' dat1: tradeSlotId
        ' dat2: locSlot, if rightClicked on a tradeHouse
        Dim featId As Integer
        Dim featType As Integer
        Dim target As Integer
        Dim regimeSlotId As Integer
        Dim regimeId As Integer
        Dim regionId As Integer
        Dim locId As Integer
        Dim tradeId As Integer
        Dim locSlotId As Integer
        Dim locId2 As Integer
        Dim slotId As Integer
        Dim tradeWanted As Integer
        Dim tradeSlotId As Integer
        Dim buildUpType As Integer

        Dim regSlotId As Integer
        Dim regId As Integer
        Dim sl As Integer
        Dim sl2 As Integer
        Dim sl3 As Integer
        Dim sl4 As Integer
        Dim sl5 As Integer
        Dim sl6 As Integer
        Dim sl7 As Integer
        Dim sl8 As Integer
        Dim sl9 As Integer
        Dim sl10 As Integer

        Dim auction As Boolean

        Dim tradeuspoId As Integer
        Dim resourceSlotId As Integer
        Dim npos As Integer
        Dim nregimeId As Integer
        Dim locSlot As Integer
        Dim npop As Integer

        Dim featTurn As Integer
        Dim busy As Boolean
        Dim busySlotId As Integer

        buildUpType = -1

        target = dat1
        locSlotId = dat2
        buildUpType = dat3

        sl8 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        sl7 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))

        sl4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0))

        sl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        sl2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        sl3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))

        ' Navy
        sl5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0)) ' Char
        sl6 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0)) ' Feats

        For i = 0 To game.Data.StringListObj(sl5).Length

            featType = Val(game.Data.StringListObj(sl5).Data(i, 7))
            featId = Val(game.Data.StringListObj(sl5).Data(i, 0))


            ' A dat3 below 1, including the default -1, accepts every row. A positive dat3
            ' restricts the scan to the row whose column 0 equals it.
            If featType > 0 And (buildUpType < 1 Or featId = buildUpType) Then

                auction = False
                ' A row in list 557 with column 0 equal to the feat, column 1 equal to 2 and
                ' column 2 equal to the current-turn regime id marks this entry as taken, so it is
                ' skipped.
                slotId = game.Data.StringListObj(sl6).FindRow3(0, featId, 1, 2, 2, game.Data.RegimeObj(game.Data.Turn).id)
                If slotId > -1 Then auction = True
                If auction = False Then
                    tradeId = Val(game.Data.StringListObj(sl5).Data(i, 1))
                    regionId = Val(game.Data.StringListObj(sl5).Data(i, 2))
                    locId = Val(game.Data.StringListObj(sl5).Data(i, 3))

                    If locId = target Then
                        Dim allowed As Boolean
                        allowed = False

                        ' Column 1 selects the test. A value of 1 defers to CheckTradeHouseBorders
                        ' mode 2, which treats dat2 as the regime id. A value of 2 requires the
                        ' regime in column 2 to exist and the "recon" entry keyed (dat2, that
                        ' regime) to be positive.
                        If tradeId = 1 Then
                            If CheckTradeHouseBorders(target, locSlotId, 2) > 0 Then allowed = True
                        ElseIf tradeId = 2 Then
                            regSlotId = game.HandyFunctionsObj.GetRegimeByID(regionId)

                            If regSlotId > -1 Then
                                regId = Val(game.Data.StringListObj(sl4).GetData3(0, locSlotId, 1, regionId, 2, "recon", 3))
                                If regId > 0 Then allowed = True
                            End If

                        End If

                        If allowed = True Then Return 1

                    End If
                End If

            End If


        Next


        Return 0
    End Function

    ''' <summary>
    ''' Reads column 6 of ZoneId's map-data row, resolves it as a location id and packs that
    ''' location's hex as X*1000+Y. Here locSlot holds the id and locId holds the LocObj index. A
    ''' column value below 1 or an unknown location returns 0.
    ''' </summary>
    Public Function CheckCoordOfZoneId(ByVal ZoneId As Integer) As Integer
        Dim locSlot As Integer
        Dim locId As Integer
        Dim sl As Integer

        sl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) ' Get MapData
        locSlot = Val(game.Data.StringListObj(sl).GetData(0, ZoneId, 6))

        If locSlot < 1 Then Return 0

        locId = game.HandyFunctionsObj.GetLocationByID(locSlot)
        If locId < 0 Then Return 0

        Dim result As Integer = game.Data.LocObj(locId).X * 1000 + game.Data.LocObj(locId).Y

        Return result

    End Function

End Class
