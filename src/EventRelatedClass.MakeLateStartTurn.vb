' Rebuilds, for the regime at game.Data.Turn, its map memory, labels, overlay sprites and
' statistics, with all state shared through game.Data string lists, hexes, locations and units. It
' prunes historical units, clamps ideology values and advances the ideology Count streaks. It then
' turns per-zone recon values into remembered terrain and MaxRecon on hexes, using a random
' generator seeded per game and round. Next it rebuilds airfield flags, removes locations with no
' backing record, redraws labels and sprites for human regimes, tallies strategic factors and
' appends record rows. Later stages read the recon, locations and labels that earlier stages set,
' so the stages must run in this order.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Works only for the regime whose index is game.Data.Turn; displayregimeid below is that
    ''' regime's id, which is the key the string lists use. Hex and unit fields store regime indexes
    ''' rather than ids, so the code keeps converting between the two forms, for example with
    ''' GetRegimeByID.
    ''' </summary>
    Public Sub ExecMakeLateStartTurn(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        ' Library name passed to most CheckStringlistID and FindLibVar lookups; the trade lists
        ' and the random list are looked up in their own libraries instead.
        Dim defaultstr As String = "SE_Data"

        Dim zoneid, regionid, locid, regimeid As Integer
        Dim num1, num2, num3, num4, num5 As Integer
        Dim i, k, x, y, dir As Integer
        Dim val1, val2, val3, val4, val5, val6, val7, val8 As Integer
        Dim count1, count2, count3 As Integer
        Dim ideology1, ideology2, ideology3 As String
        Dim zoneName, mthLabel As String
        Dim reconLevel, zoneX, zoneY As Integer
        Dim zoneVar As Integer
        Dim zoneRecon() As Integer
        Dim zoneFound() As Boolean
        Dim regimeFound() As Boolean
        Dim coord As Coordinate
        Dim labelCoord As Coordinate
        Dim brainMatrix As AIMatrix
        Dim airUnitListID As Integer
        Dim labelZoneId, stockId As Integer
        Dim featureId, featureType, featureSub As Integer
        Dim featureName, coordString, altCoordString As String
        Dim coordParts(), altList(), altCoordParts() As String
        Dim labelPlaced As Boolean
        Dim sfIndex, sfId As Integer
        Dim politicsFlag As Integer
        Dim doneen As Boolean

        ' Every list handle is resolved once, before any work: CheckStringlistID takes a library
        ' name and a number, and the value GetStringListByID returns is then used as the index
        ' into game.Data.StringListObj.
        Dim worldlistlistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 123, 0, 0))
        Dim politicsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 143, 0, 0))
        Dim featureListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 382, 0, 0))
        Dim memberListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 156, 0, 0))
        Dim memberInfoListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 242, 0, 0))
        Dim towersListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 169, 0, 0))
        Dim pollist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 168, 0, 0))
        Dim NavyListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 236, 0, 0))
        Dim NavySFID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 238, 0, 0))
        Dim NavyListTFID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 241, 0, 0))
        Dim townsListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 160, 0, 0))
        Dim hqItemsListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 273, 0, 0))
        Dim regimeReconListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 275, 0, 0))
        Dim zoneReconListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 288, 0, 0))
        ' This handle and the two stock handles below come from the SE_Trade library; strandom_int
        ' comes from SE_Random.
        Dim tradeZoneListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        Dim locationListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 148, 0, 0))
        Dim missingpeoplevarlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 368, 0, 0))
        Dim perkListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 381, 0, 0))
        Dim zoneDataListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 144, 0, 0))
        Dim recordsListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 292, 0, 0))
        Dim extraListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 388, 0, 0))
        ' Same kind of lookup, made through DrawMod.TGame rather than game. This list holds
        ' per-regime named values (ideologies, Count streaks, credits, ratings, scores). GetData2
        ' and SetData2 read and write them keyed on regime id in column 0 and value name in column
        ' 1, with the value in column 2.
        Dim stRegVar As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(defaultstr, 210, 0, 0))
        Dim strandom_int As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim stockRegisterID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim stockListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))

        ' Setting read from the random-library list. Only the type 6, sub 1 feature labels use it:
        ' they get label style 5 when it is below 1 and style 1 otherwise.
        Dim labelSetting As Integer = CInt(Val(game.Data.StringListObj(strandom_int).GetData(0, 84, 2)))

        ' Both values are the highest valid coordinate, not a count, because every map loop runs
        ' from 0 To the value inclusive.
        Dim mapwidth As Integer = game.Data.MapObj(0).MapWidth
        Dim mapheight As Integer = game.Data.MapObj(0).MapHeight
        ' Id of the regime at index Turn; the string lists key regime data by this id, not by the
        ' index.
        Dim displayregimeid As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Highest zone id in column 0 of the world list, floored at 0 so a later ReDim on it never
        ' gets a negative bound.
        Dim zoneidhighest As Integer = game.Data.StringListObj(worldlistlistID).GetHighestValue(0, False)

        If zoneidhighest < 0 Then zoneidhighest = 0

        ' Resets the card panel and strategy tab selection in EditObj: -1 means no selected
        ' target, card, hex or tab, and the panel returns to page 1 with view mode 1.
        game.EditObj.se1_CardsCategory = 0
        game.EditObj.se1_CardsTarget = -1
        game.EditObj.se1_CardsCard = -1
        game.EditObj.se1_CardsPage = 1
        game.EditObj.se1_CardsViewMode = 1
        game.EditObj.se1_CardsSelectX = -1
        game.EditObj.se1_CardsSelectY = -1
        game.EditObj.se1_StrategyTab = -1


        ' Historical unit cleanup runs for human regimes only. The loop counts down so that, if
        ' RemoveHistoricalUnit shifts later entries, no entry is skipped. A non-model entry with
        ' no live unit (GetUnitByHistorical returns -1) is removed; one that still has a unit gets
        ' its HisVar 17 set back to 0 when it is positive.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            For i = game.Data.HistoricalUnitCounter To 0 Step -1
                If game.Data.HistoricalUnitObj(i).Model = False Then
                    val1 = game.HandyFunctionsObj.GetUnitByHistorical(i)
                    If val1 = -1 Then
                        game.Data.RemoveHistoricalUnit(i)
                    ElseIf game.Data.HistoricalUnitObj(i).GiveHisVarValue(17) > 0 Then
                        game.Data.HistoricalUnitObj(i).SetHisVarValue(17, 0)
                    End If
                End If
            Next
        End If

        ' For each regime from index 2 up, the nine ideology values (three triples) are floored at
        ' 0. A value is written back only when it was negative, so values at or above 0 stay
        ' exactly as stored.
        For k = 2 To game.Data.RegimeCounter
            regimeid = game.Data.RegimeObj(k).id
            ' i selects the triple of ideology names; the streak pass below uses the same three
            ' triples.
            For i = 1 To 3
                If i = 1 Then
                    ideology1 = "democracy"
                    ideology2 = "autocracy"
                    ideology3 = "meritocracy"
                End If
                If i = 2 Then
                    ideology1 = "enforcement"
                    ideology2 = "commerce"
                    ideology3 = "government"
                End If
                If i = 3 Then
                    ideology1 = "fist"
                    ideology2 = "mind"
                    ideology3 = "heart"
                End If
                ' Two-key read: the row whose column 0 is the regime id and column 1 is the
                ' ideology name. Column 2 comes back as text, which Val and CInt turn into an
                ' Integer.
                val1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, regimeid, 1, ideology1, 2)))
                val2 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, regimeid, 1, ideology2, 2)))
                val3 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, regimeid, 1, ideology3, 2)))

                If val1 < 0 Then
                    val1 = 0
                    ' The clamped 0 is stored under the same two keys; this write passes False as
                    ' the last argument, unlike the True used by the streak writes below.
                    game.Data.StringListObj(stRegVar).SetData2(0, regimeid, 1, ideology1, 2, val1, False)
                End If
                If val2 < 0 Then
                    val2 = 0
                    game.Data.StringListObj(stRegVar).SetData2(0, regimeid, 1, ideology2, 2, val2, False)
                End If
                If val3 < 0 Then
                    val3 = 0
                    game.Data.StringListObj(stRegVar).SetData2(0, regimeid, 1, ideology3, 2, val3, False)
                End If

            Next
        Next


        ' Streak pass, for the viewing regime only. In each triple, the ideology with the highest
        ' value has its Count raised by 1 and the other two lowered by 1, and every Count is
        ' floored at 0. Example: counts 3, 0 and 5, with the second ideology highest, become 2, 1
        ' and 4.
        For i = 1 To 3
            If i = 1 Then
                ideology1 = "democracy"
                ideology2 = "autocracy"
                ideology3 = "meritocracy"
            End If
            If i = 2 Then
                ideology1 = "enforcement"
                ideology2 = "commerce"
                ideology3 = "government"
            End If
            If i = 3 Then
                ideology1 = "fist"
                ideology2 = "mind"
                ideology3 = "heart"
            End If

            val1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, ideology1, 2)))
            val2 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, ideology2, 2)))
            val3 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, ideology3, 2)))
            count1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, ideology1 & "Count", 2)))
            count2 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, ideology2 & "Count", 2)))
            count3 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, ideology3 & "Count", 2)))

            ' Ties go to the earlier ideology, because the tests run first, second, third with >=;
            ' values 40, 60 and 60 pick the second. Some value is always the largest, so one of
            ' the three tests always holds and exactly one branch runs.
            If val1 >= val2 And val1 >= val3 Then
                count1 = count1 + 1
                count2 = count2 - 1
                count3 = count3 - 1
            ElseIf val2 >= val1 And val2 >= val3 Then
                count1 = count1 - 1
                count2 = count2 + 1
                count3 = count3 - 1
            ElseIf val3 >= val1 And val3 >= val2 Then
                count1 = count1 - 1
                count2 = count2 - 1
                count3 = count3 + 1
            End If
            ' The floors stop a losing ideology's Count from going negative; a Count already at 0
            ' stays at 0 when its ideology loses again.
            If count1 < 0 Then count1 = 0
            If count2 <= 0 Then count2 = 0
            If count3 < 0 Then count3 = 0

            ' All three Counts are written back on every pass, including when they did not change.
            game.Data.StringListObj(stRegVar).SetData2(0, displayregimeid, 1, ideology1 & "Count", 2, count1, True)
            game.Data.StringListObj(stRegVar).SetData2(0, displayregimeid, 1, ideology2 & "Count", 2, count2, True)
            game.Data.StringListObj(stRegVar).SetData2(0, displayregimeid, 1, ideology3 & "Count", 2, count3, True)

        Next

        ' Zone id bound recomputed here. zoneRecon is indexed directly by zone id, so it must
        ' cover the highest id in column 0.
        zoneidhighest = game.Data.StringListObj(worldlistlistID).GetHighestValue(0, False)

        If zoneidhighest < 0 Then zoneidhighest = 0
        ReDim zoneRecon(zoneidhighest)

        ' Every list loop in this method runs 0 To Length, treating Length as the last row index.
        For i = 0 To game.Data.StringListObj(worldlistlistID).Length
            zoneid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 0)))
            num1 = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 1)))
            ' Three-key read of the viewing regime's recon for this zone: regime id in column 0,
            ' zone id in column 1 and the name recon in column 2, returning column 3.
            reconLevel = CInt(Val(game.Data.StringListObj(zoneReconListID).GetData3(0, displayregimeid, 1, zoneid, 2, "recon", 3)))
            zoneRecon(zoneid) = reconLevel
            ' Columns 10 and 11 hold the zone's centre hex, with -1 excluded by the test below.
            ' The same columns place the zone name label later.
            zoneX = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 10)))
            zoneY = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 11)))

            ' Only zones whose column 1 is 1 get this. AndAlso sits at the same precedence as And
            ' and is evaluated left to right, so HexObj is only read once the recon, coordinate
            ' and column tests have all passed, which keeps -1 coordinates out of the lookup.
            ' MaxRecon is only raised here, never lowered.
            If reconLevel >= 2 And zoneX > -1 And zoneY > -1 And num1 = 1 AndAlso game.Data.MapObj(0).HexObj(zoneX, zoneY).MaxRecon < 1 Then
                game.Data.MapObj(0).HexObj(zoneX, zoneY).MaxRecon = 1
            End If

        Next

        ' Seeded from the game id and the round, so the same game and round replay the same rolls.
        ' Example: GameID 5 in round 3 gives seed 5 + 3 * 9994 = 29987. A roll happens only when
        ' its recon threshold is reached, so adding, removing or reordering a roll shifts every
        ' later outcome on the map.
        Dim st1 As New System.Random(game.Data.GameID + game.Data.Round * 9994)

        ' Index of the hex library variable that stores each hex's zone id; each later stage that
        ' reads it looks it up again.
        zoneVar = game.Data.FindLibVar("Zones", defaultstr)

        ' Remembered-terrain pass over every owned hex (Regime > -1) whose zone has positive recon
        ' for the viewing regime. LastLT, LastSpr and LastReg, indexed by the viewing regime's
        ' index, hold what that regime remembers of the hex.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then
                    val3 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneVar)

                    ' val3 is the hex's zone id and indexes zoneRecon directly. Hexes in zones
                    ' with recon 0 or below keep whatever memory they already had.
                    If zoneRecon(val3) > 0 Then

                        ' A hex never remembered (LastLT -1) is given landscape 43, sprite 0 and
                        ' its current owner. A hex already remembered only has its owner
                        ' refreshed. Only the roll below copies the real terrain.
                        If game.Data.MapObj(0).HexObj(x, y).LastLT(game.Data.Turn) = -1 Then
                            game.Data.MapObj(0).HexObj(x, y).LastLT(game.Data.Turn) = 43
                            game.Data.MapObj(0).HexObj(x, y).LastSpr(game.Data.Turn) = 0
                            game.Data.MapObj(0).HexObj(x, y).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(x, y).Regime
                        Else
                            game.Data.MapObj(0).HexObj(x, y).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(x, y).Regime
                        End If

                        ' The chance to copy the real landscape and sprite is recon * 20 against
                        ' 0..99. Next(0, 100) returns 0 to 99 and the test is <=, so recon 1 gives
                        ' val2 20 and 21 winning outcomes (21%). Recon 5 or more gives 100, which
                        ' always succeeds.
                        val2 = zoneRecon(val3) * 20

                        If st1.Next(0, 100) <= val2 Then
                            game.Data.MapObj(0).HexObj(x, y).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                            game.Data.MapObj(0).HexObj(x, y).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(x, y).SpriteNr
                            game.Data.MapObj(0).HexObj(x, y).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(x, y).Regime
                        End If

                        ' From recon 4, a hex with a road gets MaxRecon 1 without a roll.
                        If zoneRecon(val3) >= 4 AndAlso game.HandyFunctionsObj.HasHexRoad(x, y, 0) AndAlso game.Data.MapObj(0).HexObj(x, y).MaxRecon < 1 Then
                            game.Data.MapObj(0).HexObj(x, y).MaxRecon = 1
                        End If

                        ' From recon 6, a second roll with chance (recon - 5) * 20 can lift
                        ' MaxRecon to 1. Recon 6 gives 20, so outcomes 0..20 win (21%); recon 10
                        ' gives 100 and always wins.
                        If zoneRecon(val3) >= 6 Then
                            val2 = (zoneRecon(val3) - 5) * 20
                            If st1.Next(0, 100) <= val2 AndAlso game.Data.MapObj(0).HexObj(x, y).MaxRecon < 1 Then
                                game.Data.MapObj(0).HexObj(x, y).MaxRecon = 1
                            End If
                        End If

                        ' From recon 11, a roll with chance (recon - 10) * 5 can lift MaxRecon to
                        ' 10. Recon 11 gives val2 5, so 6 of 100 outcomes win; recon 30 gives 100
                        ' and always wins.
                        If zoneRecon(val3) >= 11 Then
                            val2 = (zoneRecon(val3) - 10) * 5
                            If st1.Next(0, 100) <= val2 AndAlso game.Data.MapObj(0).HexObj(x, y).MaxRecon < 10 Then
                                game.Data.MapObj(0).HexObj(x, y).MaxRecon = 10
                            End If
                        End If

                        ' From recon 21, the roll uses Next(0, 80), which returns 0 to 79, against
                        ' recon - 20, and can lift MaxRecon to 100. Recon 21 gives 2 winning
                        ' outcomes of 80 (2.5%); recon 100 gives 80 and always wins.
                        If zoneRecon(val3) >= 21 Then
                            val2 = zoneRecon(val3) - 20
                            If st1.Next(0, 80) <= val2 AndAlso game.Data.MapObj(0).HexObj(x, y).MaxRecon < 100 Then
                                game.Data.MapObj(0).HexObj(x, y).MaxRecon = 100
                            End If
                        End If

                        'Try to give neighbouring Zones some recon
                        For dir = 1 To 6
                            ' HexNeighbour is asked for each of the six directions on map 0; a
                            ' neighbour past the map edge reports onmap False and is skipped.
                            coord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                            If coord.onmap = True Then
                                val4 = game.Data.MapObj(0).HexObj(coord.x, coord.y).GetHexLibVarValue(zoneVar)

                                ' A sea neighbour of any hex reached here gets its real landscape
                                ' and sprite remembered, with no roll and no owner update.
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(coord.x, coord.y).LandscapeType).IsSea = True Then
                                    If zoneRecon(val3) >= 1 Then
                                        game.Data.MapObj(0).HexObj(coord.x, coord.y).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(coord.x, coord.y).LandscapeType
                                        game.Data.MapObj(0).HexObj(coord.x, coord.y).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(coord.x, coord.y).SpriteNr
                                    End If
                                ElseIf val4 <> val3 AndAlso zoneRecon(val3) >= 5 AndAlso zoneRecon(val4) >= 0 Then
                                    ' A land neighbour in a different zone is touched only when
                                    ' this zone's recon is at least 5. It gets the 43/0
                                    ' placeholder if never remembered, otherwise a refreshed
                                    ' owner, and in both cases MaxRecon lifted to at least 1.
                                    If game.Data.MapObj(0).HexObj(coord.x, coord.y).LastLT(game.Data.Turn) = -1 Then
                                        game.Data.MapObj(0).HexObj(coord.x, coord.y).LastLT(game.Data.Turn) = 43
                                        game.Data.MapObj(0).HexObj(coord.x, coord.y).LastSpr(game.Data.Turn) = 0
                                    Else
                                        game.Data.MapObj(0).HexObj(coord.x, coord.y).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(coord.x, coord.y).Regime
                                    End If

                                    ' MaxRecon is lifted even when the neighbour already had a
                                    ' memory, so a zone border seen from a well-scouted zone stays
                                    ' visible.
                                    If zoneRecon(val3) >= 5 AndAlso game.Data.MapObj(0).HexObj(coord.x, coord.y).MaxRecon < 1 Then
                                        game.Data.MapObj(0).HexObj(coord.x, coord.y).MaxRecon = 1
                                    End If

                                End If
                            End If

                        Next
                    End If

                End If
            Next
        Next

        'add recon from Local Brain maps
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then

            ' Human regimes only. Cells of the regime's own zones are marked 1 on an AI matrix,
            ' ExpandAndAddValueForAnyRegime runs with the arguments shown, and the following pass
            ' acts only on cells whose value ends up above 1 and at most 5.
            brainMatrix = New AIMatrix(game.DC2AIObj)
            ' ownZone is indexed by zone id and sized with 9999 spare entries past the highest id
            ' in column 0.
            Dim zonenr As Integer = game.Data.StringListObj(worldlistlistID).GetHighestValue(0, False)
            Dim ownZone(zonenr + 9999) As Boolean
            zoneVar = game.Data.FindLibVar("Zones", defaultstr)

            For i = 0 To game.Data.StringListObj(worldlistlistID).Length
                zoneid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 0)))
                ' Column 8 holds a regime id; it is compared with the id, not the index, of the
                ' regime at Turn.
                regionid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 8)))
                If regionid = game.Data.RegimeObj(game.Data.Turn).id Then ownZone(zoneid) = True
            Next

            For x = 0 To mapwidth
                For y = 0 To mapheight
                    val2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneVar)
                    ' Zone id 0 is never treated as own, because only ids above 0 are checked.
                    If val2 > 0 AndAlso ownZone(val2) = True Then
                        brainMatrix.Value(x, y) = 1
                    End If
                Next
            Next

            brainMatrix.ExpandAndAddValueForAnyRegime(6, True, 9999, False)

            val1 = 0
            For x = 0 To mapwidth
                For y = 0 To mapheight
                    ' Only hexes holding a location qualify, and only when that location's ID
                    ' equals the zone's column 6 value, which this method uses as the zone's main
                    ' location throughout. Such a hex gets MaxRecon and this turn's ReconPts
                    ' raised to at least 1, and its real landscape and sprite remembered.
                    If brainMatrix.Value(x, y) > 1 And brainMatrix.Value(x, y) <= 5 And game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                        val2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneVar)
                        If val2 > 0 Then
                            val3 = CInt(Val(game.Data.StringListObj(worldlistlistID).GetData(0, val2, 6)))
                            If game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).ID = val3 Then
                                If game.Data.MapObj(0).HexObj(x, y).MaxRecon < 1 Then game.Data.MapObj(0).HexObj(x, y).MaxRecon = 1
                                If game.Data.MapObj(0).HexObj(x, y).ReconPts(game.Data.Turn) < 1 Then game.Data.MapObj(0).HexObj(x, y).ReconPts(game.Data.Turn) = 1
                                game.Data.MapObj(0).HexObj(x, y).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                                game.Data.MapObj(0).HexObj(x, y).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(x, y).SpriteNr
                            End If
                        End If
                    End If
                Next
            Next

        End If

        ' The processing object adds naval recon only when the navy helper reports it enabled.
        If Helper_NavyEnabled() = True Then
            game.ProcessingObj.RECON_AddNaval(False)
        End If

        '-------------------------------------
        '--------Fog of War stuff-------------
        '-------------------------------------

        ReDim regimeFound(game.Data.RegimeCounter)

        ' Fog-of-war bookkeeping starts here. Re-dimensioning zoneRecon discards the values the
        ' terrain pass above used.
        zoneidhighest = game.Data.StringListObj(worldlistlistID).GetHighestValue(0, False)
        ReDim zoneFound(zoneidhighest)
        ReDim zoneRecon(zoneidhighest)

        zoneVar = game.Data.FindLibVar("Zones", defaultstr)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' A hex counts as seen when it has an owner and positive ReconPts for the viewing
                ' regime's index this turn. Its zone is marked found only when the id lies between
                ' 1 and the highest id, and the owner's regime index is marked found.
                If game.Data.MapObj(0).HexObj(x, y).Regime > -1 AndAlso game.Data.MapObj(0).HexObj(x, y).ReconPts(game.Data.Turn) > 0 Then
                    val3 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneVar)
                    If val3 > 0 And val3 <= zoneidhighest Then
                        zoneFound(val3) = True
                    End If

                    regimeFound(game.Data.MapObj(0).HexObj(x, y).Regime) = True

                End If
            Next
        Next

        ' Every other regime seen on the map, from index 2 up, has its recon entry for the viewing
        ' regime raised to at least 1 and is unhidden. val2 is floored at 1 just before the test,
        ' so hideFromList is cleared for every such regime, and the entry is written back even
        ' when unchanged.
        For i = 2 To game.Data.RegimeCounter
            If i <> game.Data.Turn And regimeFound(i) = True Then
                val1 = game.Data.RegimeObj(i).id
                val2 = CInt(Val(game.Data.StringListObj(regimeReconListID).GetData3(0, displayregimeid, 1, val1, 2, "recon", 3)))
                If val2 < 1 Then val2 = 1
                If val2 >= 1 Then
                    game.Data.RegimeObj(i).hideFromList = False
                End If
                game.Data.StringListObj(regimeReconListID).SetData3(0, displayregimeid, 1, val1, 2, "recon", 3, val2, True)

            End If
        Next

        ' Zones seen this turn have their recon entry floored at 0 and written back; unseen zones
        ' are not written. zoneRecon takes every zone's current value either way.
        For i = 0 To game.Data.StringListObj(worldlistlistID).Length
            zoneid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 0)))
            val2 = CInt(Val(game.Data.StringListObj(zoneReconListID).GetData3(0, displayregimeid, 1, zoneid, 2, "recon", 3)))
            If zoneFound(zoneid) = True Then
                If val2 < 0 Then val2 = 0
                game.Data.StringListObj(zoneReconListID).SetData3(0, displayregimeid, 1, zoneid, 2, "recon", 3, val2, True)
            End If
            zoneRecon(zoneid) = val2
        Next


        'Airfield List stuff
        If game.EventRelatedObj.Helper_AirEnabled() = True Then

            ' The air list is looked up only when air is enabled, and it is skipped when the
            ' lookup gives -1.
            airUnitListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 534, 0, 0))

            If airUnitListID > -1 Then
                For i = 0 To game.Data.StringListObj(airUnitListID).Length
                    zoneid = CInt(Val(game.Data.StringListObj(airUnitListID).Data(i, 0)))
                    locid = CInt(Val(game.Data.StringListObj(airUnitListID).Data(i, 6)))
                    ' A row counts when column 0 equals the viewing regime id and column 6 is
                    ' positive. The two hex coordinate pairs in columns 1-2 and 3-4 then get
                    ' MaxRecon of at least 1.
                    If zoneid = displayregimeid And locid > 0 Then
                        num1 = CInt(Val(game.Data.StringListObj(airUnitListID).Data(i, 1)))
                        num2 = CInt(Val(game.Data.StringListObj(airUnitListID).Data(i, 2)))
                        num3 = CInt(Val(game.Data.StringListObj(airUnitListID).Data(i, 3)))
                        num4 = CInt(Val(game.Data.StringListObj(airUnitListID).Data(i, 4)))

                        If game.Data.MapObj(0).HexObj(num1, num2).MaxRecon < 1 Then game.Data.MapObj(0).HexObj(num1, num2).MaxRecon = 1
                        If game.Data.MapObj(0).HexObj(num3, num4).MaxRecon < 1 Then game.Data.MapObj(0).HexObj(num3, num4).MaxRecon = 1

                    End If
                Next
            End If
        End If

        ' Airfield and location pass over every hex that holds a location. Each location's
        ' isAirfield and tempAirfieldLevel are cleared first, so they reflect only what this pass
        ' sets.
        zoneVar = game.Data.FindLibVar("Zones", defaultstr)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then

                    game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).isAirfield = False
                    game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).tempAirfieldLevel = 0

                    ' Locations on unowned hexes have their flags cleared but are never removed.
                    If game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then
                        val5 = 0
                        val1 = game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).ID
                        val3 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneVar)

                        ' Two-key read of the location list by hex coordinates (column 3 = x,
                        ' column 4 = y), returning column 1. A positive value keeps the location.
                        ' CheckHardcoded_AssetFamilyLevel, called with the zone, 551 and the hex,
                        ' then gives the airfield level, and a level above 0 marks the location as
                        ' an airfield.
                        val2 = CInt(Val(game.Data.StringListObj(locationListID).GetData2(3, x, 4, y, 1)))
                        If val2 > 0 Then
                            val5 = 1
                            num1 = game.Data.FindLibVar("airbasePoints", defaultstr)
                            num2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(num1)

                            num3 = CheckHardcoded_AssetFamilyLevel(val3, 551, x, y, True)
                            If num3 > 0 Then
                                game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).tempAirfieldLevel = num3
                                game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).isAirfield = True
                            End If

                        Else
                            ' With no location list row, the location survives only if it is its
                            ' zone's main location (column 6) and the zone's town has pop plus
                            ' worker of at least 1. Example: pop 0 and worker 0 sum to 0, so the
                            ' location is removed.
                            game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).isAirfield = False

                            val2 = CInt(Val(game.Data.StringListObj(worldlistlistID).GetData(0, val3, 6)))
                            If val2 = val1 Then
                                val5 = 1
                                val6 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, val3, 1, "pop", 2)))
                                val7 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, val3, 1, "worker", 2)))
                                If val6 + val7 < 1 Then
                                    val5 = 0
                                End If
                            End If
                        End If

                        ' val5 is still 0 when neither rule kept the location, and RemoveLoc then
                        ' deletes it from game data.
                        If val5 = 0 Then
                            game.Data.RemoveLoc(game.Data.MapObj(0).HexObj(x, y).Location)
                        End If

                    End If
                End If
            Next
        Next

        zoneVar = game.Data.FindLibVar("Zones", defaultstr)

        ' Labels, the sea-hex reset and the location types are rebuilt only for human regimes.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then

            ' Location types are set for the whole map before any label is placed.
            Helper_SetLocationTypeForHex(0, 0, mapwidth, mapheight)

            ' labelarr marks hexes that already carry a label, and every placement below checks
            ' and sets it. Earlier passes therefore win a hex: main locations, then zone names,
            ' then small location labels, then features.
            Dim labelarr(,) As Boolean
            Dim specarr() As Boolean
            ReDim labelarr(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
            ReDim specarr(game.Data.StringListObj(featureListID).Length + 10)

            ' All existing labels are cleared first, so only the labels this pass places remain.
            ExecClearAllLabels(-1, -1, 0, 0, "")

            ' Sea hexes have their three special types and sprites reset to -1 here; land hexes
            ' are reset in the overlay pass near the end.
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If game.HandyFunctionsObj.IsHexSea(x, y, 0) = True Then
                        game.Data.MapObj(0).HexObj(x, y).SpecialType = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialType2 = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialType3 = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1
                    End If
                Next
            Next

            ' A zone's main location (column 6) gets a name label only when its hex has MaxRecon
            ' above 0, so unexplored main locations stay unnamed.
            For i = 0 To game.Data.StringListObj(worldlistlistID).Length
                val6 = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 6)))
                If val6 > 0 Then
                    num1 = game.HandyFunctionsObj.GetLocationByID(val6)
                    If num1 > -1 Then
                        x = game.Data.LocObj(num1).X
                        y = game.Data.LocObj(num1).Y

                        If game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 Then
                            ExecSetLabel(x, y, 1, 1, game.Data.LocObj(num1).Name)
                            labelarr(x, y) = True
                        End If
                    End If
                End If

                ' Zones whose column 1 is 2 always get their name from column 7 at their centre
                ' hex, whatever their recon.
                If CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 1))) = 2 Then
                    labelZoneId = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 0)))
                    x = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 10)))
                    y = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 11)))
                    zoneName = game.Data.StringListObj(worldlistlistID).Data(i, 7)
                    ExecSetLabel(x, y, 2, 1, zoneName)

                    ' stockRegisterID maps a zone id to a stock id in column 1. A positive id adds
                    ' a second label with that stock's column 3 text followed by MTH.
                    stockId = CInt(Val(game.Data.StringListObj(stockRegisterID).GetData(0, labelZoneId, 1)))
                    If stockId > 0 Then

                        mthLabel = game.Data.StringListObj(stockListID).GetData(0, stockId, 3) & " MTH"
                        ' The MTH label is placed only below row 0. It goes one column right,
                        ' wrapping to column 0 past the map width, on the row above for even x and
                        ' on the same row for odd x. Example: a centre at (4, 7) puts it at (5,
                        ' 6), and (5, 7) puts it at (6, 7). Both cases set SpecialType2 and
                        ' SpecialSprite2 on the hex directly above the centre.
                        If y > 0 Then

                            ' (x + 2) Mod 2 is 0 exactly when x is even.
                            If (x + 2) Mod 2 = 0 Then
                                val8 = x + 1
                                If val8 > game.Data.MapObj(0).MapWidth Then val8 = 0

                                ExecSetLabel(val8, y - 1, 1, 2, mthLabel)
                                game.Data.MapObj(0).HexObj(x, y - 1).SpecialType2 = 1
                                game.Data.MapObj(0).HexObj(x, y - 1).SpecialSprite2 = stockId
                            Else
                                val8 = x + 1
                                If val8 > game.Data.MapObj(0).MapWidth Then val8 = 0

                                ExecSetLabel(val8, y, 1, 2, mthLabel)
                                game.Data.MapObj(0).HexObj(x, y - 1).SpecialType2 = 1
                                game.Data.MapObj(0).HexObj(x, y - 1).SpecialSprite2 = stockId
                            End If

                        End If
                    End If

                    ' Reserving the centre hex keeps later small labels off a zone name.
                    labelarr(x, y) = True
                End If
            Next

            ' Small labels for location list rows whose type (column 1) has a column 3 value of at
            ' least 1 in zoneDataListID. The label goes at the coordinates in columns 3 and 4,
            ' skipping hexes already labelled or holding no location.
            For i = 0 To game.Data.StringListObj(locationListID).Length
                labelZoneId = CInt(Val(game.Data.StringListObj(locationListID).Data(i, 0)))
                val8 = CInt(Val(game.Data.StringListObj(worldlistlistID).GetData(0, labelZoneId, 8)))
                val1 = CInt(Val(game.Data.StringListObj(locationListID).Data(i, 1)))
                num3 = CInt(Val(game.Data.StringListObj(zoneDataListID).GetData(0, val1, 3)))
                If num3 >= 1 Then

                    x = CInt(Val(game.Data.StringListObj(locationListID).Data(i, 3)))
                    y = CInt(Val(game.Data.StringListObj(locationListID).Data(i, 4)))

                    ' An x of -1 marks a row with no placed hex; AndAlso keeps it away from
                    ' labelarr.
                    If x > -1 AndAlso labelarr(x, y) = False Then
                        num1 = game.Data.MapObj(0).HexObj(x, y).Location
                        If num1 > -1 Then ExecSetSmallLabel(x, y, game.Data.LocObj(num1).Name, 10, "")
                    End If
                End If

            Next

            If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                For i = 0 To game.Data.StringListObj(featureListID).Length
                    featureId = CInt(Val(game.Data.StringListObj(featureListID).Data(i, 0)))
                    featureName = game.Data.StringListObj(featureListID).Data(i, 1)
                    featureType = CInt(Val(game.Data.StringListObj(featureListID).Data(i, 2)))
                    featureSub = CInt(Val(game.Data.StringListObj(featureListID).Data(i, 3)))
                    ' Type 9 features with a name are placed from stored coordinates. Column 5
                    ' holds "x,y", and column 4 holds optional alternatives as
                    ' "x,y,sub#x,y,sub". The coordinate text must contain a comma, or
                    ' coordParts(1) throws IndexOutOfRangeException.
                    If featureType = 9 And featureName.Length > 0 Then

                        ' Only the primary coordinate text is split here; the alternatives are
                        ' split below, and only if the primary spots fail.
                        altCoordString = game.Data.StringListObj(featureListID).Data(i, 4)
                        coordString = game.Data.StringListObj(featureListID).Data(i, 5)
                        coordParts = coordString.Split(CChar(","))

                        labelCoord.x = CInt(Val(coordParts(0)))
                        labelCoord.y = CInt(Val(coordParts(1)))

                        labelPlaced = False
                        ' The primary coordinate is used only when it is within the map maximum
                        ' and the hex has a river. Otherwise neither it nor any alternative is
                        ' tried for this feature.
                        If labelCoord.x <= game.Data.MapObj(0).MapWidth And labelCoord.y <= game.Data.MapObj(0).MapHeight Then

                            If game.HandyFunctionsObj.HasHexRiver(labelCoord.x, labelCoord.y, 0) Then
                                ' First choice is the hex itself, if unlabelled and holding no
                                ' location, with style 5 for sub 1 and 25 otherwise. Second
                                ' choice, only for sub below 1 and not on the last row, is the hex
                                ' directly below it, with style 15.
                                If labelarr(labelCoord.x, labelCoord.y) = False And game.Data.MapObj(0).HexObj(labelCoord.x, labelCoord.y).Location = -1 Then
                                    If featureSub = 1 Then
                                        ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 5, "")
                                    Else
                                        ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 25, "")
                                    End If
                                    labelPlaced = True
                                    labelarr(labelCoord.x, labelCoord.y) = True
                                ElseIf (labelCoord.y < game.Data.MapObj(0).MapHeight And featureSub < 1) AndAlso (labelarr(labelCoord.x, labelCoord.y + 1) = False And game.Data.MapObj(0).HexObj(labelCoord.x, labelCoord.y + 1).Location = -1) Then
                                    ExecSetSmallLabel(labelCoord.x, labelCoord.y + 1, featureName, 15, "")
                                    labelarr(labelCoord.x, labelCoord.y + 1) = True
                                    labelPlaced = True
                                End If


                                ' Alternatives are tried only when both spots failed and the text
                                ' is longer than 2 characters. Each entry sets its own sub, which
                                ' picks style 5 or 25 as above, and the first entry that is on the
                                ' map, unlabelled and without a location wins. Example: with
                                ' 12,4,1#13,5,0 and (12,4) already labelled, (13,5) gets style 25.
                                If labelPlaced = False AndAlso altCoordString.Length > 2 Then
                                    altList = altCoordString.Split(CChar("#"))

                                    For k = 0 To altList.GetUpperBound(0)
                                        altCoordParts = altList(k).Split(CChar(","))
                                        labelCoord.x = CInt(Val(altCoordParts(0)))
                                        labelCoord.y = CInt(Val(altCoordParts(1)))
                                        featureSub = CInt(Val(altCoordParts(2)))

                                        If labelCoord.x >= 0 And labelCoord.x <= mapwidth And labelCoord.y >= 0 And labelCoord.y <= mapheight AndAlso labelPlaced = False AndAlso (labelarr(labelCoord.x, labelCoord.y) = False And game.Data.MapObj(0).HexObj(labelCoord.x, labelCoord.y).Location = -1) Then
                                            If featureSub = 1 Then
                                                ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 5, "")
                                            Else
                                                ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 25, "")
                                            End If
                                            labelPlaced = True
                                            labelarr(labelCoord.x, labelCoord.y) = True
                                        End If
                                        ' Exit For stops at the first placed entry, so later
                                        ' alternatives are never split.
                                        If labelPlaced = True Then Exit For
                                    Next
                                End If
                            End If
                        End If
                    Else
                        ' Other features, including type 9 with an empty name, take their hex from
                        ' Helper_GetBestHexNameCoord and are placed only when it is on the map and
                        ' unlabelled. Style by type: 1 and 2 use 10, 7 uses 2, 5 uses 5, 1, 3 or 4
                        ' by sub, and 6 with sub 1 follows labelSetting. Any other type gets no
                        ' label.
                        labelCoord = Helper_GetBestHexNameCoord(featureId, featureType, featureSub)
                        If labelCoord.onmap = True AndAlso labelarr(labelCoord.x, labelCoord.y) = False Then

                            If featureType = 1 Then
                                ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 10, "")
                                labelarr(labelCoord.x, labelCoord.y) = True
                            End If

                            If featureType = 2 Then
                                ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 10, "")
                                labelarr(labelCoord.x, labelCoord.y) = True
                            End If

                            If featureType = 7 Then
                                ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 2, "")
                                labelarr(labelCoord.x, labelCoord.y) = True
                            End If

                            If featureType = 5 Then
                                If featureSub = 6 Then
                                    ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 5, "")
                                    labelarr(labelCoord.x, labelCoord.y) = True
                                ElseIf featureSub = 1 Then
                                    ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 1, "")
                                    labelarr(labelCoord.x, labelCoord.y) = True
                                ElseIf featureSub = 7 Then
                                    ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 3, "")
                                    labelarr(labelCoord.x, labelCoord.y) = True
                                Else
                                    ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 4, "")
                                    labelarr(labelCoord.x, labelCoord.y) = True
                                End If
                            End If

                            If featureType = 6 AndAlso featureSub = 1 Then

                                If labelSetting < 1 Then
                                    ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 5, "")
                                    labelarr(labelCoord.x, labelCoord.y) = True
                                Else
                                    ExecSetSmallLabel(labelCoord.x, labelCoord.y, featureName, 1, "")
                                    labelarr(labelCoord.x, labelCoord.y) = True
                                End If
                            End If

                        End If
                    End If

                Next

            End If

        End If

        ' ExecMakeMaximization runs after the recon and label passes and before the strategic
        ' factor tally, with False as its argument.
        ExecMakeMaximization(False)

        'population present

        For k = 0 To game.Data.RegimeCounter
            ' Per-regime strategic factor presence, kept for every regime index including 0 and 1.
            ' ReDim Preserve keeps the stored rounds but can only change the last bound, so once
            ' the array exists its first bound must already equal SFTypeCounter; the second bound
            ' grows to Round + 1.
            ReDim Preserve game.Data.RegimeObj(k).SPresent(game.Data.SFTypeCounter, game.Data.Round + 1)
            For i = 0 To game.Data.SFTypeCounter
                ' Column 0 and the current round's column are zeroed before the tally, so running
                ' this again in the same round does not double the counts.
                game.Data.RegimeObj(k).SPresent(i, 0) = 0
                game.Data.RegimeObj(k).SPresent(i, game.Data.Round) = 0
            Next
        Next

        ' Every non-predefined unit (PreDef -1) adds the Qty of each of its factors to its own
        ' regime's row for that factor's type in the current round. Example: two factors of type 3
        ' with Qty 5 and 7 add 12 to SPresent(3, Round).
        With game.Data
            For i = 0 To .UnitCounter
                If .UnitObj(i).PreDef = -1 Then
                    k = .UnitObj(i).Regime
                    For sfIndex = 0 To .UnitObj(i).SFCount
                        sfId = .UnitObj(i).SFList(sfIndex)

                        .RegimeObj(k).SPresent(.SFObj(sfId).Type, .Round) = .RegimeObj(k).SPresent(.SFObj(sfId).Type, .Round) + .SFObj(sfId).Qty
                    Next
                End If
            Next
        End With

        ' Trade lists for the statistics block; stockList2ID resolves with the same arguments as
        ' stockListID above.
        Dim stockPriceListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 251, 0, 0))
        Dim stockList2ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim stockSFListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 254, 0, 0))

        ' Column 1 of the viewing regime's politics row gates the statistics block: doneen stays
        ' True only when it equals 1, or when Turn is -1. Combined with Turn >= 1 below, the
        ' statistics run only for regime index 1 and up with that flag set.
        politicsFlag = CInt(Val(game.Data.StringListObj(politicsID).GetData(0, displayregimeid, 1)))

        doneen = True
        If game.Data.Turn > -1 AndAlso politicsFlag <> 1 Then doneen = False

        ' Procedure locals start at 0 or Nothing on each call, so totals such as traderCredits,
        ' zoneCount and invMetal start from 0 even though the reset block below does not list
        ' them.
        Dim debugDone As Boolean
        Dim templist As SimpleList
        Dim pm() As Integer
        Dim capitalLoc, capitalZone As Integer
        Dim invFood, invMetal, invWater, invIP, invFuel, invAmmo, invEnergy, invRareMetal, invHiTech, invMachines, invAtomics As Integer
        Dim residents, workers, colonists, recruits, soldiers, freefolk As Integer
        Dim greenCount, regularCount, seasonedCount, veteranCount As Integer
        Dim regularMilitia, seasonedMilitia, veteranMilitia As Integer
        Dim totalXp, totalMorale, totalHunger As Integer
        Dim sizeHex, zoneCount, salarySum, popSum, manpowerTotal As Integer
        Dim traderCredits, traderFood, traderMetal, traderFuel, traderAmmo, traderRareMetal, traderHiTech, traderMachines, traderAtomics, traderWater As Integer
        Dim priceFood, priceMetal, priceOil, priceWater, priceRareMetal, priceHiTech, priceMachines, priceRadioactive As Integer
        Dim debugName As String
        Dim dbgFreeFolk, dbgPopCredits, dbgPrivateFood, dbgPublicCredits, dbgPopHappy, dbgWorkerHappy, dbgPopLoyalty, dbgPopHunger, dbgQol, dbgCulture As Integer
        Dim dbgTraderCredits, dbgTraderFood, dbgTraderMetal, dbgTraderOil, dbgTraderAmmo, dbgTraderWater As Integer
        Dim zoneName2 As String
        Dim popularity, word, prestigeDamage, resPts, bpVar, creditsVar As Integer
        Dim lawcost_bp, lawcost_crd, lawcost_pp As Integer
        Dim fleetListID, zoneRegisterID As Integer
        Dim totalCredits, traderCreditsTotal, regimeCreditsTotal, zoneCreditsTotal As Integer

        If game.Data.Turn >= 1 And doneen = True Then

            debugDone = False

            ' templist holds the stock ids already summed, so a trader registered to several zones
            ' is counted once. pm holds the rating values at indexes 1 to 21.
            templist = New SimpleList
            ReDim pm(22)

            ' The capital location comes from column 12 of the politics row. capitalZone is the
            ' zone whose column 6 equals that location, found by searching column 6 and returning
            ' column 0.
            capitalLoc = CInt(Val(game.Data.StringListObj(politicsID).GetData(0, displayregimeid, 12)))
            capitalZone = CInt(Val(game.Data.StringListObj(worldlistlistID).GetData(6, capitalLoc, 0)))

            invEnergy = 0
            invFood = 0
            invFuel = 0
            invIP = 0
            invWater = 0
            invAtomics = 0
            invAmmo = 0
            residents = 0
            workers = 0
            colonists = 0
            recruits = 0
            soldiers = 0
            freefolk = 0
            invRareMetal = 0
            invHiTech = 0
            invMachines = 0
            greenCount = 0
            seasonedCount = 0
            regularCount = 0
            veteranCount = 0
            regularMilitia = 0
            seasonedMilitia = 0
            veteranMilitia = 0
            totalXp = 0
            totalMorale = 0
            totalHunger = 0
            sizeHex = 0

            ' SizeHex counts the hexes owned by regime index Turn across the full map.
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then sizeHex = sizeHex + 1
                Next
            Next
            salarySum = 0
            popSum = 0

            ' Zone pass. Every zone with a positive column 8 feeds the trader totals; only zones
            ' of the viewing regime add to size, salary, manpower, zone records, inventories,
            ' capital prices and the debug snapshot.
            For i = 0 To game.Data.StringListObj(worldlistlistID).Length
                zoneid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 0)))
                regionid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 8)))
                locid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 6)))

                If regionid > 0 Then
                    val1 = CInt(Val(game.Data.StringListObj(stockRegisterID).GetData(0, zoneid, 1)))
                    val3 = 0

                    ' Only new stock ids are summed. Credits come from column 1 of the stock row,
                    ' and each resource adds columns 2 and 3 of the row keyed by the stock id and
                    ' the item id.
                    If val1 > 0 AndAlso templist.FindNr(val1, -1, -1, -1, -1, -1) = -1 Then
                        templist.Add(val1, 1, 0, 0, 0, 0, 0, True, False)
                        val2 = CInt(Val(game.Data.StringListObj(stockList2ID).GetData(0, val1, 1)))
                        traderCredits = traderCredits + val2

                        traderFood = traderFood + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 7, 2)))
                        traderFood = traderFood + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 7, 3)))

                        traderMetal = traderMetal + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 2, 2)))
                        traderMetal = traderMetal + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 2, 3)))

                        traderFuel = traderFuel + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 1, 2)))
                        traderFuel = traderFuel + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 1, 3)))

                        traderAmmo = traderAmmo + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 10, 2)))
                        traderAmmo = traderAmmo + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 10, 3)))

                        traderRareMetal = traderRareMetal + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 3, 2)))
                        traderRareMetal = traderRareMetal + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 3, 3)))

                        traderHiTech = traderHiTech + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 14, 2)))
                        traderHiTech = traderHiTech + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 14, 3)))

                        traderMachines = traderMachines + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 13, 2)))
                        traderMachines = traderMachines + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 13, 3)))

                        traderAtomics = traderAtomics + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 4, 2)))
                        traderAtomics = traderAtomics + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 4, 3)))

                        traderWater = traderWater + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 5, 2)))
                        traderWater = traderWater + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 5, 3)))

                    End If


                    ' Column 8 holds a regime id; GetRegimeByID turns it into an index to compare
                    ' with Turn.
                    If game.HandyFunctionsObj.GetRegimeByID(regionid) = game.Data.Turn Then

                        zoneCount = zoneCount + 1

                        ' Growth and pop are floored at 0 before summing, so a negative zone
                        ' cannot pull the salary average down.
                        val1 = Math.Max(0, CInt(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "privateCreditsGrowth", 2)))
                        val2 = Math.Max(0, CInt(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "pop", 2)))

                        'Salary
                        salarySum = salarySum + val1
                        popSum = popSum + val2

                        val1 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "pop", 2)))

                        'Manpower
                        residents = residents + val1
                        val1 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "worker", 2)))
                        workers = workers + val1

                        val1 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "freefolk", 2)))
                        freefolk = freefolk + val1

                        zoneName2 = game.Data.StringListObj(worldlistlistID).Data(i, 7)

                        ' Zone Populace packs pop and workers as 100 * pop + worker, so pop 12
                        ' with 340 workers records 1540. Zone records are written only for human
                        ' regimes.
                        val1 = 100 * CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "pop", 2))) + CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "worker", 2)))
                        If game.Data.RegimeObj(game.Data.Turn).AI = False Then game.Data.StringListObj(recordsListID).AddRowWithDataFast("Zone Populace", game.Data.Turn.ToString, zoneName2, game.Data.Round.ToString, val1.ToString)

                        val1 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "pop", 2)))
                        val2 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "worker", 2)))
                        val3 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "popHapiness", 2)))
                        val4 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "workerHapiness", 2)))
                        ' Happiness is the headcount-weighted mean of pop and worker happiness:
                        ' pop 10 at 60 with 30 workers at 40 gives (600 + 1200) / 40 = 45. An
                        ' empty zone records 0 rather than dividing by 0, and CInt rounds halves
                        ' to even.
                        If val1 + val2 > 0 Then
                            val5 = CInt((val1 * val3 + val2 * val4) / (val1 + val2))
                        Else
                            val5 = 0
                        End If

                        If game.Data.RegimeObj(game.Data.Turn).AI = False Then game.Data.StringListObj(recordsListID).AddRowWithDataFast("Zone Avg. Happiness", game.Data.Turn.ToString, zoneName2, game.Data.Round.ToString, val5.ToString)

                        val1 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "pop", 2)))
                        val2 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "worker", 2)))
                        val3 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "popHunger", 2)))
                        val4 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "workerHunger", 2)))
                        ' Hunger uses the same weighting and the same empty-zone rule.
                        If val1 + val2 > 0 Then
                            val5 = CInt((val1 * val3 + val2 * val4) / (val1 + val2))
                        Else
                            val5 = 0
                        End If

                        If game.Data.RegimeObj(game.Data.Turn).AI = False Then game.Data.StringListObj(recordsListID).AddRowWithDataFast("Zone Hunger", game.Data.Turn.ToString, zoneName2, game.Data.Round.ToString, val5.ToString)

                        ' The zone's main location adds its item weights, by item id, to the
                        ' national inventory when the location resolves and has an items object.
                        If locid > 0 Then
                            val2 = game.HandyFunctionsObj.GetLocationByID(locid)

                            If val2 > -1 AndAlso IsNothing(game.Data.LocObj(val2).items) = False Then
                                'Inventory
                                invFood = invFood + game.Data.LocObj(val2).items.list.FindWeight(7, -1, -1, -1, -1, -1)
                                invMetal = invMetal + game.Data.LocObj(val2).items.list.FindWeight(2, -1, -1, -1, -1, -1)
                                invFuel = invFuel + game.Data.LocObj(val2).items.list.FindWeight(1, -1, -1, -1, -1, -1)
                                invIP = invIP + game.Data.LocObj(val2).items.list.FindWeight(8, -1, -1, -1, -1, -1)
                                invWater = invWater + game.Data.LocObj(val2).items.list.FindWeight(5, -1, -1, -1, -1, -1)
                                invAmmo = invAmmo + game.Data.LocObj(val2).items.list.FindWeight(10, -1, -1, -1, -1, -1)
                                invEnergy = invEnergy + game.Data.LocObj(val2).items.list.FindWeight(15, -1, -1, -1, -1, -1)
                                invRareMetal = invRareMetal + game.Data.LocObj(val2).items.list.FindWeight(3, -1, -1, -1, -1, -1)
                                invHiTech = invHiTech + game.Data.LocObj(val2).items.list.FindWeight(14, -1, -1, -1, -1, -1)
                                invMachines = invMachines + game.Data.LocObj(val2).items.list.FindWeight(13, -1, -1, -1, -1, -1)
                                invAtomics = invAtomics + game.Data.LocObj(val2).items.list.FindWeight(4, -1, -1, -1, -1, -1)

                            End If
                        End If

                        'Capital price indexes
                        If zoneid = capitalZone Then

                            ' Price index = 100 * the capital trader's current price (column 4 of
                            ' its row for the item) / the base price (column 5 of the price list
                            ' row for the item). Example: a current price of 150 against a base of
                            ' 100 records 150.
                            val1 = CInt(Val(game.Data.StringListObj(stockRegisterID).GetData(0, zoneid, 1)))

                            priceFood = CInt(100 * CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 7, 4))) / CInt(Val(game.Data.StringListObj(stockPriceListID).GetData(0, 7, 5))))
                            priceMetal = CInt(100 * CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 2, 4))) / CInt(Val(game.Data.StringListObj(stockPriceListID).GetData(0, 2, 5))))
                            priceOil = CInt(100 * CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 1, 4))) / CInt(Val(game.Data.StringListObj(stockPriceListID).GetData(0, 1, 5))))
                            priceWater = CInt(100 * CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 5, 4))) / CInt(Val(game.Data.StringListObj(stockPriceListID).GetData(0, 5, 5))))
                            priceRareMetal = CInt(100 * CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 3, 4))) / CInt(Val(game.Data.StringListObj(stockPriceListID).GetData(0, 3, 5))))
                            priceHiTech = CInt(100 * CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 14, 4))) / CInt(Val(game.Data.StringListObj(stockPriceListID).GetData(0, 14, 5))))
                            priceMachines = CInt(100 * CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 13, 4))) / CInt(Val(game.Data.StringListObj(stockPriceListID).GetData(0, 13, 5))))
                            priceRadioactive = CInt(100 * CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 4, 4))) / CInt(Val(game.Data.StringListObj(stockPriceListID).GetData(0, 4, 5))))
                        End If


                        'debug_export
                        If Helper_IsDebug() AndAlso debugDone = False Then
                            ' The debug snapshot comes only from the first own zone reached in
                            ' list order; debugDone blocks the rest.
                            debugDone = True
                            debugName = "Debug " & game.Data.StringListObj(worldlistlistID).Data(i, 7)
                            dbgFreeFolk = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "freeFolk", 2)))
                            dbgPopCredits = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "popCredits", 2)))
                            dbgPrivateFood = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "privateFood", 2)))
                            dbgPublicCredits = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "publicCredits", 2)))
                            dbgPopHappy = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "popHapiness", 2)))
                            dbgWorkerHappy = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "workerHapiness", 2)))
                            dbgPopLoyalty = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "popLoyalty", 2)))
                            dbgPopHunger = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "popHunger", 2)))
                            dbgQol = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "qol", 2)))
                            dbgCulture = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, zoneid, 1, "culture", 2)))

                            val1 = CInt(Val(game.Data.StringListObj(stockRegisterID).GetData(0, zoneid, 1)))

                            If val1 > 0 Then
                                val2 = CInt(Val(game.Data.StringListObj(stockList2ID).GetData(0, val1, 1)))
                                dbgTraderCredits = val2
                                dbgTraderFood = CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 7, 2)))
                                dbgTraderFood = dbgTraderFood + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 7, 3)))

                                dbgTraderMetal = CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 2, 2)))
                                dbgTraderMetal = dbgTraderMetal + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 2, 3)))
                                dbgTraderOil = CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 1, 2)))
                                dbgTraderOil = dbgTraderOil + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 1, 3)))
                                dbgTraderAmmo = CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 10, 2)))
                                dbgTraderAmmo = dbgTraderAmmo + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 10, 3)))
                                dbgTraderWater = CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 5, 2)))
                                dbgTraderWater = dbgTraderWater + CInt(Val(game.Data.StringListObj(stockSFListID).GetData2(0, val1, 1, 5, 3)))

                            End If
                        End If

                    End If

                End If


            Next

            ' Private salary average, scaled by 10 and floored: a growth sum of 250 over pop 100
            ' records 25. It is skipped when pop is 0 and written for AI regimes too.
            If popSum > 0 And game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                salarySum = CInt(Math.Floor((salarySum * 10) / popSum))
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Economy", game.Data.Turn.ToString, "Private Salary mCr", game.Data.Round.ToString, salarySum.ToString)
            End If

            ' Unit pass over the viewing regime's non-predefined units. Each factor's people class
            ' (tv1) sorts its Qty into troop classes 1 to 4 or militia classes 12 to 14; other
            ' classes count only towards XP and morale, which are summed weighted by Qty.
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then

                    For k = 0 To game.Data.UnitObj(i).SFCount
                        val1 = game.Data.UnitObj(i).SFList(k)

                        val2 = game.Data.SFObj(val1).People

                        val3 = game.Data.PeopleObj(val2).tv1

                        If val3 = 1 Then greenCount = greenCount + game.Data.SFObj(val1).Qty
                        If val3 = 2 Then regularCount = regularCount + game.Data.SFObj(val1).Qty
                        If val3 = 3 Then seasonedCount = seasonedCount + game.Data.SFObj(val1).Qty
                        If val3 = 4 Then veteranCount = veteranCount + game.Data.SFObj(val1).Qty

                        If val3 = 12 Then regularMilitia = regularMilitia + game.Data.SFObj(val1).Qty
                        If val3 = 13 Then seasonedMilitia = seasonedMilitia + game.Data.SFObj(val1).Qty
                        If val3 = 14 Then veteranMilitia = veteranMilitia + game.Data.SFObj(val1).Qty

                        totalXp = totalXp + (game.Data.SFObj(val1).Qty * game.Data.SFObj(val1).Xp)
                        totalMorale = totalMorale + (game.Data.SFObj(val1).Qty * game.Data.SFObj(val1).Mor)
                    Next

                    'soldiers
                    val1 = game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)

                    ' Soldiers are the unit's absolute power points from GetPowerPtsAbsolute, not
                    ' a head count, and hunger (historical var 81) is weighted by the same points.
                    soldiers = soldiers + val1

                    'Hunger
                    val4 = game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).GiveHisVarValue(81)

                    totalHunger = totalHunger + (val4 * val1)


                    ' Only HQs with an items object add recruits (item 9), colonists (item 12) and
                    ' their stock to the inventory totals.
                    If game.Data.UnitObj(i).IsHQ = True AndAlso IsNothing(game.Data.UnitObj(i).items) = False Then

                        'recruits
                        val1 = game.Data.UnitObj(i).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                        recruits = recruits + val1
                        val1 = game.Data.UnitObj(i).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                        colonists = colonists + val1

                        'Inventory
                        invFood = invFood + game.Data.UnitObj(i).items.list.FindWeight(7, -1, -1, -1, -1, -1)
                        invMetal = invMetal + game.Data.UnitObj(i).items.list.FindWeight(2, -1, -1, -1, -1, -1)
                        invFuel = invFuel + game.Data.UnitObj(i).items.list.FindWeight(1, -1, -1, -1, -1, -1)
                        invIP = invIP + game.Data.UnitObj(i).items.list.FindWeight(8, -1, -1, -1, -1, -1)
                        invWater = invWater + game.Data.UnitObj(i).items.list.FindWeight(5, -1, -1, -1, -1, -1)
                        invAmmo = invAmmo + game.Data.UnitObj(i).items.list.FindWeight(10, -1, -1, -1, -1, -1)
                        invEnergy = invEnergy + game.Data.UnitObj(i).items.list.FindWeight(15, -1, -1, -1, -1, -1)
                        invRareMetal = invRareMetal + game.Data.UnitObj(i).items.list.FindWeight(3, -1, -1, -1, -1, -1)
                        invHiTech = invHiTech + game.Data.UnitObj(i).items.list.FindWeight(14, -1, -1, -1, -1, -1)
                        invMachines = invMachines + game.Data.UnitObj(i).items.list.FindWeight(13, -1, -1, -1, -1, -1)
                        invAtomics = invAtomics + game.Data.UnitObj(i).items.list.FindWeight(4, -1, -1, -1, -1, -1)

                    End If

                End If

            Next

            ' The averages divide by total power points, floored at 1, so a regime with no units
            ' records 0 rather than dividing by zero. Example: a morale sum of 1200 over 40 points
            ' gives 30. They must be taken before soldiers is scaled by 100 below, or they would
            ' shrink a hundredfold.
            totalXp = CInt(totalXp / Math.Max(1, soldiers))
            totalMorale = CInt(totalMorale / Math.Max(1, soldiers))
            totalHunger = CInt(totalHunger / Math.Max(1, soldiers))

            ' Headcounts are scaled by 100 for the records. Free folk is scaled but is not part of
            ' manpowerTotal.
            workers = workers * 100
            soldiers = soldiers * 100
            greenCount = greenCount * 100
            regularCount = regularCount * 100
            seasonedCount = seasonedCount * 100
            veteranCount = veteranCount * 100
            regularMilitia = regularMilitia * 100
            seasonedMilitia = seasonedMilitia * 100
            veteranMilitia = veteranMilitia * 100
            residents = residents * 100
            recruits = recruits * 100
            colonists = colonists * 100
            freefolk = freefolk * 100

            manpowerTotal = workers + soldiers + residents + colonists + recruits

            ' For each human regime index from 2 up, comparative rows are added with that index in
            ' the owner column but the viewing regime's name and values, so every human player's
            ' charts gain a line for this regime. Levels are packed as level * 100 + fraction:
            ' tech 3 with fraction 45 records 345.
            For i = 2 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).AI = False Then
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Comparative Manpower<REGIMES>", i.ToString, game.Data.RegimeObj(game.Data.Turn).Name, game.Data.Round.ToString, manpowerTotal.ToString)

                    val1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "techLevel", 2)))
                    val2 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "techLevelFraction", 2)))
                    val1 = val1 * 100 + val2
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Comparative Tech Level<REGIMES>", i.ToString, game.Data.RegimeObj(game.Data.Turn).Name, game.Data.Round.ToString, val1.ToString)

                    val1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "adminLevel", 2)))
                    val2 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "adminLevelFraction", 2)))
                    val1 = val1 * 100 + val2
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Comparative Admin Level<REGIMES>", i.ToString, game.Data.RegimeObj(game.Data.Turn).Name, game.Data.Round.ToString, val1.ToString)

                    val1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "cultureLevel", 2)))
                    val2 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "cultureLevelFraction", 2)))
                    val1 = val1 * 100 + val2

                    ' game.Data.Designer, parsed as a number, picks the category name from 142 up.
                    If CInt(Val(game.Data.Designer)) >= 142 Then
                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Comparative Civilisation Level<REGIMES>", i.ToString, game.Data.RegimeObj(game.Data.Turn).Name, game.Data.Round.ToString, val1.ToString)
                    Else
                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Comparative Culture Level<REGIMES>", i.ToString, game.Data.RegimeObj(game.Data.Turn).Name, game.Data.Round.ToString, val1.ToString)
                    End If

                    ' Victory score and virtus are divided by 10 with CInt, which rounds halves to
                    ' even: 125 records 12 and 135 records 14.
                    val1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "victoryScore", 2)))
                    val1 = CInt(val1 / 10)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Comparative Victory Score", i.ToString, game.Data.RegimeObj(game.Data.Turn).Name, game.Data.Round.ToString, val1.ToString)

                    If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                        val1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "virtus", 2)))
                        val1 = CInt(val1 / 10)
                        ' With SuperAdminRights, the virtus row goes to the category without
                        ' <REGIMES>.
                        If game.SuperAdminRights = True Then
                            game.Data.StringListObj(recordsListID).AddRowWithDataFast("Comparative Virtus Score", i.ToString, game.Data.RegimeObj(game.Data.Turn).Name, game.Data.Round.ToString, val1.ToString)
                        Else
                            game.Data.StringListObj(recordsListID).AddRowWithDataFast("Comparative Virtus Score<REGIMES>", i.ToString, game.Data.RegimeObj(game.Data.Turn).Name, game.Data.Round.ToString, val1.ToString)
                        End If
                    End If

                End If
            Next


            ' Human regimes get the full record set. AI regimes take the Else branch, which
            ' records SizeHex and, unless the regime is asleep, the manpower and score rows.
            If game.Data.RegimeObj(game.Data.Turn).AI = False Then

                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Troops", game.Data.Turn.ToString, "Green Troops", game.Data.Round.ToString, greenCount.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Troops", game.Data.Turn.ToString, "Regular Troops", game.Data.Round.ToString, regularCount.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Troops", game.Data.Turn.ToString, "Seasoned Troops", game.Data.Round.ToString, seasonedCount.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Troops", game.Data.Turn.ToString, "Veteran Troops", game.Data.Round.ToString, veteranCount.ToString)

                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Troops", game.Data.Turn.ToString, "Regular Militia", game.Data.Round.ToString, regularMilitia.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Troops", game.Data.Turn.ToString, "Seasoned Militia", game.Data.Round.ToString, seasonedMilitia.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Troops", game.Data.Turn.ToString, "Veteran Militia", game.Data.Round.ToString, veteranMilitia.ToString)

                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Military Stats", game.Data.Turn.ToString, "Average Experience", game.Data.Round.ToString, totalXp.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Military Stats", game.Data.Turn.ToString, "Average Morale", game.Data.Round.ToString, totalMorale.ToString)

                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Military Stats", game.Data.Turn.ToString, "Average Hunger", game.Data.Round.ToString, totalHunger.ToString)

                ' Both sides carry the 100 scale, so it cancels: militia 20 and soldiers 80 before
                ' scaling give 100 * 2000 / 8000 = 25.
                val1 = CInt(100 * (regularMilitia + seasonedMilitia + veteranMilitia) / Math.Max(1, soldiers))

                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Military Stats", game.Data.Turn.ToString, "Miltia Percentage", game.Data.Round.ToString, val1.ToString)


                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Total Manpower", game.Data.Round.ToString, manpowerTotal.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Population", game.Data.Round.ToString, residents.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Workers", game.Data.Round.ToString, workers.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Soldiers", game.Data.Round.ToString, soldiers.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Recruits", game.Data.Round.ToString, recruits.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Colonists", game.Data.Round.ToString, colonists.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Free Folk", game.Data.Round.ToString, freefolk.ToString)


                'War Stocks
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Food", game.Data.Round.ToString, invFood.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Metal", game.Data.Round.ToString, invMetal.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Water", game.Data.Round.ToString, invWater.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Industrial Points", game.Data.Round.ToString, invIP.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Fuel", game.Data.Round.ToString, invFuel.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Ammunition", game.Data.Round.ToString, invAmmo.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Energy", game.Data.Round.ToString, invEnergy.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Rare Metals", game.Data.Round.ToString, invRareMetal.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Hi-Tech Items", game.Data.Round.ToString, invHiTech.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Machines", game.Data.Round.ToString, invMachines.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Inventories", game.Data.Turn.ToString, "Atomics", game.Data.Round.ToString, invAtomics.ToString)


                'copy other records over
                popularity = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "popularity", 2)))
                ' Regime values are copied as read. The law costs stay 0 and are not recorded
                ' unless politics is enabled.
                word = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "word", 2)))
                prestigeDamage = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "prestigeDamage", 2)))
                bpVar = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "bp", 2)))
                creditsVar = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "credits", 2)))

                resPts = game.Data.RegimeObj(game.Data.Turn).ResPts

                If Helper_PolticsEnabled() = True Then
                    lawcost_bp = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "lawcost_bp", 2)))
                    lawcost_pp = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "lawcost_pp", 2)))
                    lawcost_crd = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "lawcost_crd", 2)))
                End If


                game.Data.StringListObj(recordsListID).AddRowWithDataFast("National", game.Data.Turn.ToString, "Popularity", game.Data.Round.ToString, popularity.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("National", game.Data.Turn.ToString, "Word", game.Data.Round.ToString, word.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("National", game.Data.Turn.ToString, "Prestige Damage", game.Data.Round.ToString, prestigeDamage.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("National", game.Data.Turn.ToString, "Political Points", game.Data.Round.ToString, resPts.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("National", game.Data.Turn.ToString, "Size", game.Data.Round.ToString, zoneCount.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("National", game.Data.Turn.ToString, "SizeHex", game.Data.Round.ToString, sizeHex.ToString)

                'politics Records
                If game.EventRelatedObj.Helper_PolticsEnabled() = True Then

                    val1 = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "apparatchik", 2))))
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Politics", game.Data.Turn.ToString, "Apparatchik", game.Data.Round.ToString, val1.ToString)

                    val1 = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "virtus", 2))))
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Politics", game.Data.Turn.ToString, "Virtus", game.Data.Round.ToString, val1.ToString)

                    ' Designer 233 and up adds the three score rows. Designer 234 and up also
                    ' calls ExecPoliticalRules_Election for the regime at Turn with True, True.
                    If CInt(Val(game.Data.Designer)) >= 233 Then

                        val1 = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "moralityScore", 2))))
                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Politics", game.Data.Turn.ToString, "Morality Score", game.Data.Round.ToString, val1.ToString)

                        val1 = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "wellbeingScore", 2))))
                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Politics", game.Data.Turn.ToString, "Wellbeing Score", game.Data.Round.ToString, val1.ToString)

                        val1 = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "ascendencyScore", 2))))
                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Politics", game.Data.Turn.ToString, "Ascendency Score", game.Data.Round.ToString, val1.ToString)

                    End If

                    If CInt(Val(game.Data.Designer)) >= 234 Then

                        ExecPoliticalRules_Election(game.Data.Turn, True, True)
                    End If

                End If
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("National", game.Data.Turn.ToString, "BP", game.Data.Round.ToString, bpVar.ToString)

                If Helper_PolticsEnabled() = True Then
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Law Costs", game.Data.Turn.ToString, "Law Costs BP", game.Data.Round.ToString, lawcost_bp.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Law Costs", game.Data.Turn.ToString, "Law Costs PP", game.Data.Round.ToString, lawcost_pp.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Law Costs", game.Data.Turn.ToString, "Law Costs Crd", game.Data.Round.ToString, lawcost_crd.ToString)
                End If

                ' The trader totals gathered in the zone pass are recorded only in debug mode.
                If Helper_IsDebug() = True Then

                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Credits", game.Data.Round.ToString, traderCredits.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Food ", game.Data.Round.ToString, traderFood.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Metals", game.Data.Round.ToString, traderMetal.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Fuel", game.Data.Round.ToString, traderFuel.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Water", game.Data.Round.ToString, traderWater.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Rare Metals", game.Data.Round.ToString, traderRareMetal.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Hi-Tech Items", game.Data.Round.ToString, traderHiTech.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Machines", game.Data.Round.ToString, traderMachines.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Global Trader Stocks", game.Data.Turn.ToString, "Atomics", game.Data.Round.ToString, traderAtomics.ToString)

                End If

                ' All 21 ratings are read into pm, but only eight of them go to the Ratings
                ' category.
                pm(1) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "charismaRating", 2)))
                pm(2) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "seniorityRating", 2)))
                pm(3) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "ambitionRating", 2)))
                pm(4) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "loyaltyRating", 2)))
                pm(5) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "warRating", 2)))
                pm(6) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "ageRating", 2)))
                pm(7) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "willpowerRating", 2)))
                pm(8) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "popularityRating", 2)))
                pm(9) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "taxationRating", 2)))
                pm(10) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "cultureRating", 2)))
                pm(11) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "qolRating", 2)))
                pm(12) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "techRating", 2)))
                pm(13) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "wordRating", 2)))
                pm(14) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "sizeRating", 2)))
                pm(15) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "fearRating", 2)))
                pm(16) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "workerPercentRating", 2)))
                pm(17) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "friendsRating", 2)))
                pm(18) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "tariffsRating", 2)))
                pm(19) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "ModelCountRating", 2)))
                pm(20) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "casualtiesRating", 2)))
                pm(21) = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "expanseRating", 2)))


                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Ratings", game.Data.Turn.ToString, "popularity Rating", game.Data.Round.ToString, pm(8).ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Ratings", game.Data.Turn.ToString, "culture Rating", game.Data.Round.ToString, pm(10).ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Ratings", game.Data.Turn.ToString, "qol Rating", game.Data.Round.ToString, pm(11).ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Ratings", game.Data.Turn.ToString, "tech Rating", game.Data.Round.ToString, pm(12).ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Ratings", game.Data.Turn.ToString, "size Rating", game.Data.Round.ToString, pm(14).ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Ratings", game.Data.Turn.ToString, "casualties Rating", game.Data.Round.ToString, pm(20).ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Ratings", game.Data.Turn.ToString, "expanse Rating", game.Data.Round.ToString, pm(21).ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Ratings", game.Data.Turn.ToString, "friends Rating", game.Data.Round.ToString, pm(17).ToString)



                ' The price indexes are 0 when the capital zone was not among the viewing regime's
                ' zones.
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Capital Price Indexes", game.Data.Turn.ToString, "Food Price Index", game.Data.Round.ToString, priceFood.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Capital Price Indexes", game.Data.Turn.ToString, "Metal Price Index", game.Data.Round.ToString, priceMetal.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Capital Price Indexes", game.Data.Turn.ToString, "Oil Price Index", game.Data.Round.ToString, priceOil.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Capital Price Indexes", game.Data.Turn.ToString, "Water Price Index", game.Data.Round.ToString, priceWater.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Capital Price Indexes", game.Data.Turn.ToString, "Rare Metals Price Index", game.Data.Round.ToString, priceRareMetal.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Capital Price Indexes", game.Data.Turn.ToString, "Radioactives Price Index", game.Data.Round.ToString, priceRadioactive.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Capital Price Indexes", game.Data.Turn.ToString, "Machines Price Index", game.Data.Round.ToString, priceMachines.ToString)
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("Capital Price Indexes", game.Data.Turn.ToString, "Hi-Tech Price Index", game.Data.Round.ToString, priceHiTech.ToString)

                If game.EventRelatedObj.Helper_NavyEnabled() = True Then
                    ' zoneRegisterID resolves with the same arguments as stockRegisterID.
                    fleetListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
                    zoneRegisterID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))

                    'Trade Variables
                    For i = 0 To game.Data.StringListObj(stockList2ID).Length
                        ' Stock rows whose column 2 is 1 get three records: how many zone register
                        ' rows name the stock in column 1, and the ships and dividendPaid values
                        ' from the fleet list.
                        val2 = CInt(Val(game.Data.StringListObj(stockList2ID).Data(i, 2)))
                        If val2 = 1 Then

                            labelZoneId = CInt(Val(game.Data.StringListObj(stockList2ID).Data(i, 0)))

                            val3 = 0
                            For k = 0 To game.Data.StringListObj(zoneRegisterID).Length
                                If CInt(Val(game.Data.StringListObj(zoneRegisterID).Data(k, 1))) = labelZoneId Then val3 = val3 + 1
                            Next

                            game.Data.StringListObj(recordsListID).AddRowWithDataFast("MTH Zone Control", game.Data.Turn.ToString, game.Data.StringListObj(stockList2ID).Data(i, 3) & " MTH", game.Data.Round.ToString, val3.ToString)


                            val4 = CInt(Val(game.Data.StringListObj(fleetListID).GetData2(0, labelZoneId, 1, "ships", 2)))
                            game.Data.StringListObj(recordsListID).AddRowWithDataFast("MTH Fleet Size", game.Data.Turn.ToString, game.Data.StringListObj(stockList2ID).Data(i, 3) & " MTH", game.Data.Round.ToString, val4.ToString)

                            val4 = CInt(Val(game.Data.StringListObj(fleetListID).GetData2(0, labelZoneId, 1, "dividendPaid", 2)))
                            game.Data.StringListObj(recordsListID).AddRowWithDataFast("MTH Total Dividend Paid", game.Data.Turn.ToString, game.Data.StringListObj(stockList2ID).Data(i, 3) & " MTH", game.Data.Round.ToString, val4.ToString)

                        End If

                    Next
                End If


                ' Debug records for the snapshot zone, every trader, every regime and every zone,
                ' followed by the credit totals.
                If Helper_IsDebug() Then

                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName, game.Data.Turn.ToString, "Free Folk", game.Data.Round.ToString, dbgFreeFolk.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName, game.Data.Turn.ToString, "Private Credits", game.Data.Round.ToString, dbgPopCredits.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName, game.Data.Turn.ToString, "Public Investment Credits", game.Data.Round.ToString, dbgPublicCredits.ToString)

                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Happy", game.Data.Turn.ToString, "Pop Happiness", game.Data.Round.ToString, dbgPopHappy.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Happy", game.Data.Turn.ToString, "Worker Happiness", game.Data.Round.ToString, dbgWorkerHappy.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Happy", game.Data.Turn.ToString, "Pop Loyalty", game.Data.Round.ToString, dbgPopLoyalty.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName, game.Data.Turn.ToString, "Private Food", game.Data.Round.ToString, dbgPrivateFood.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Happy", game.Data.Turn.ToString, "Pop Hunger", game.Data.Round.ToString, dbgPopHunger.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Happy", game.Data.Turn.ToString, "QOL", game.Data.Round.ToString, dbgQol.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Happy", game.Data.Turn.ToString, "Culture", game.Data.Round.ToString, dbgCulture.ToString)

                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Trade", game.Data.Turn.ToString, "Trader Credits", game.Data.Round.ToString, dbgTraderCredits.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Trade", game.Data.Turn.ToString, "Trader Food ", game.Data.Round.ToString, dbgTraderFood.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Trade", game.Data.Turn.ToString, "Trader Metal", game.Data.Round.ToString, dbgTraderMetal.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Trade", game.Data.Turn.ToString, "Trader Oil", game.Data.Round.ToString, dbgTraderOil.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Trade", game.Data.Turn.ToString, "Trader Ammo", game.Data.Round.ToString, dbgTraderAmmo.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast(debugName & " Trade", game.Data.Turn.ToString, "Trader Water", game.Data.Round.ToString, dbgTraderWater.ToString)

                    totalCredits = 0
                    traderCreditsTotal = 0
                    regimeCreditsTotal = 0
                    zoneCreditsTotal = 0


                    'debug_export
                    For i = 0 To game.Data.StringListObj(stockList2ID).Length
                        ' Each trader row records its credits (column 1) under Trader House # plus
                        ' its stock id (column 0).
                        val1 = CInt(Val(game.Data.StringListObj(stockList2ID).Data(i, 0)))
                        val2 = CInt(Val(game.Data.StringListObj(stockList2ID).Data(i, 1)))
                        traderCreditsTotal = traderCreditsTotal + val2

                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Trader Credits", game.Data.Turn.ToString, "Trader House #" & val1.ToString, game.Data.Round.ToString, val2.ToString)
                    Next

                    'Regime Credits
                    For i = 0 To game.Data.RegimeCounter
                        ' This loop covers every regime index from 0, unlike the comparative loop,
                        ' which starts at 2.
                        val1 = game.Data.RegimeObj(i).id
                        val2 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, val1, 1, "credits", 2)))
                        regimeCreditsTotal = regimeCreditsTotal + val2

                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Regime Credits", game.Data.Turn.ToString, game.Data.RegimeObj(i).Name, game.Data.Round.ToString, val2.ToString)
                    Next

                    'Zone Credits
                    For i = 0 To game.Data.StringListObj(worldlistlistID).Length
                        ' Every zone in the world list is included here, owned or not.
                        val1 = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 0)))
                        zoneName = game.Data.StringListObj(worldlistlistID).Data(i, 7)
                        val2 = CInt(Val(game.Data.StringListObj(townsListID).GetData2(0, val1, 1, "popCredits", 2)))
                        zoneCreditsTotal = zoneCreditsTotal + val2

                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Pop Credits", game.Data.Turn.ToString, zoneName, game.Data.Round.ToString, val2.ToString)
                    Next

                    ' Total credits is the sum of the trader, regime and zone totals.
                    totalCredits = totalCredits + traderCreditsTotal
                    totalCredits = totalCredits + regimeCreditsTotal
                    totalCredits = totalCredits + zoneCreditsTotal

                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Total Credits", game.Data.Turn.ToString, "Total", game.Data.Round.ToString, totalCredits.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Total Credits", game.Data.Turn.ToString, "Traders", game.Data.Round.ToString, traderCreditsTotal.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Total Credits", game.Data.Turn.ToString, "Regime", game.Data.Round.ToString, regimeCreditsTotal.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Total Credits", game.Data.Turn.ToString, "Zone", game.Data.Round.ToString, zoneCreditsTotal.ToString)

                End If

            Else
                ' AI regimes: SizeHex is always recorded. Manpower and scores are recorded only
                ' when the regime is not asleep and politics is enabled.
                game.Data.StringListObj(recordsListID).AddRowWithDataFast("National", game.Data.Turn.ToString, "SizeHex", game.Data.Round.ToString, sizeHex.ToString)

                If game.Data.RegimeObj(game.Data.Turn).Sleep = False AndAlso game.EventRelatedObj.Helper_PolticsEnabled() = True Then

                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Total Manpower", game.Data.Round.ToString, manpowerTotal.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Population", game.Data.Round.ToString, residents.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Workers", game.Data.Round.ToString, workers.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Soldiers", game.Data.Round.ToString, soldiers.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Recruits", game.Data.Round.ToString, recruits.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Colonists", game.Data.Round.ToString, colonists.ToString)
                    game.Data.StringListObj(recordsListID).AddRowWithDataFast("Manpower", game.Data.Turn.ToString, "Free Folk", game.Data.Round.ToString, freefolk.ToString)

                    If CInt(Val(game.Data.Designer)) >= 233 Then
                        val1 = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "moralityScore", 2))))
                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Politics", game.Data.Turn.ToString, "Morality Score", game.Data.Round.ToString, val1.ToString)

                        val1 = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "wellbeingScore", 2))))
                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Politics", game.Data.Turn.ToString, "Wellbeing Score", game.Data.Round.ToString, val1.ToString)

                        val1 = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "ascendencyScore", 2))))
                        game.Data.StringListObj(recordsListID).AddRowWithDataFast("Politics", game.Data.Turn.ToString, "Ascendency Score", game.Data.Round.ToString, val1.ToString)

                    End If

                End If
            End If
        End If

        ' HQ item rows for the viewing regime are deleted from the top index down, so RemoveRow
        ' does not skip rows, and are rebuilt below from the current HQ stock.
        For i = game.Data.StringListObj(hqItemsListID).Length To 0 Step -1
            If CInt(Val(game.Data.StringListObj(hqItemsListID).Data(i, 1))) = displayregimeid Then game.Data.StringListObj(hqItemsListID).RemoveRow(i)
        Next


        For i = 0 To game.Data.StringListObj(worldlistlistID).Length
            locid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 6)))
            regionid = CInt(Val(game.Data.StringListObj(worldlistlistID).Data(i, 8)))

            ' Only zones of the viewing regime are exported, and only when their main location's
            ' hex is still owned by regime index Turn. Each positive item weight becomes a row
            ' holding the HQ's historical ID, the regime id, the item id and the weight, padded
            ' with empty columns.
            If regionid = displayregimeid AndAlso locid > 0 Then

                val1 = game.HandyFunctionsObj.GetLocationByID(locid)

                If val1 > -1 AndAlso game.Data.MapObj(0).HexObj(game.Data.LocObj(val1).X, game.Data.LocObj(val1).Y).Regime = game.Data.Turn Then

                    val2 = game.Data.LocObj(val1).HQ
                    If val2 > -1 Then
                        val3 = game.Data.UnitObj(val2).Historical
                        If val3 > -1 Then
                            val4 = game.Data.HistoricalUnitObj(val3).ID

                            If IsNothing(game.Data.UnitObj(val2).items) = False Then

                                For k = 0 To game.Data.UnitObj(val2).items.list.Counter
                                    If game.Data.UnitObj(val2).items.list.Weight(k) > 0 Then
                                        game.Data.StringListObj(hqItemsListID).AddRowWithData(val4.ToString, displayregimeid.ToString, game.Data.UnitObj(val2).items.list.Id(k).ToString, game.Data.UnitObj(val2).items.list.Weight(k).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        Next


        ' These matrices cache per-hex library variables for use within the overlay pass.
        Dim zoneMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim mineTypeMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim mineEaseMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim mineReserveMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim discoveryMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim freeFolkMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim perkMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)

        ' Library variable indexes for zone, mining ease, type and reserve, discovery, free folk
        ' and perk.
        Dim locsiedlungvar As Integer = game.Data.FindLibVar("Zones", defaultstr)
        Dim miningeasevar As Integer = game.Data.FindLibVar("MiningEase", defaultstr)
        Dim miningtypevar As Integer = game.Data.FindLibVar("MiningType", defaultstr)
        Dim miningreservevar As Integer = game.Data.FindLibVar("MiningReserve", defaultstr)
        Dim discoveryvar As Integer = game.Data.FindLibVar("MiningDiscovery", defaultstr)
        Dim freefolkvar As Integer = game.Data.FindLibVar("freeFolk", defaultstr)
        Dim performancevar As Integer = game.Data.FindLibVar("perk", defaultstr)

        Dim mineType1, mineType2, mineType3, mineType4, mineType5 As Integer
        Dim isCapitalLoc, isOtherLoc, discoveredFlag, mineMatch, foreignCount As Integer
        Dim locFlag, zoneType, zoneSubType As Integer
        Dim pic, pic3 As Integer

        ' Overlay pass, human regimes only. A hex has a single mining type, so at most one mine
        ' flag is set per hex and the order of the If chains below does not change the result.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then

            For x = 0 To mapwidth
                For y = 0 To mapheight
                    ' Flags are reset for each hex; mineMatch and foreignCount are reset just
                    ' before the location scan.
                    mineType1 = 0
                    mineType5 = 0
                    mineType2 = 0
                    isOtherLoc = 0
                    mineType3 = 0
                    isCapitalLoc = 0
                    discoveredFlag = 0
                    mineType4 = 0


                    'Cleanup Graphics
                    If game.HandyFunctionsObj.IsHexSea(x, y, 0) = False Then
                        ' Land hexes lose their special types and sprites here; sea hexes were
                        ' cleared before the label pass.
                        game.Data.MapObj(0).HexObj(x, y).SpecialType = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialType2 = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialType3 = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1
                    End If


                    zoneMatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(locsiedlungvar)
                    freeFolkMatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(freefolkvar)
                    perkMatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(performancevar)


                    'locsiedlungvar is the zone id
                    val1 = CInt(Val(game.Data.StringListObj(worldlistlistID).GetData(0, zoneMatrix.Value(x, y), 8)))
                    ' Column 6 of the hex's zone row is the zone's main location id.
                    val6 = CInt(Val(game.Data.StringListObj(worldlistlistID).GetData(0, zoneMatrix.Value(x, y), 6)))

                    mineEaseMatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(miningeasevar)
                    mineTypeMatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(miningtypevar)
                    mineReserveMatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(miningreservevar)
                    discoveryMatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(discoveryvar)

                    ' With fog of war off, the discovery value is cleared on the hex as well, so
                    ' every hex with a mining type and reserve left gets a mine flag below.
                    If game.Data.FOWOn = False And discoveryMatrix.Value(x, y) > 0 Then
                        game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(discoveryvar, 0)
                        discoveryMatrix.Value(x, y) = 0
                    End If

                    ' A mine flag is set only for a positive type with reserve left and discovery
                    ' below 1.
                    If mineTypeMatrix.Value(x, y) > 0 And mineReserveMatrix.Value(x, y) > 0 AndAlso discoveryMatrix.Value(x, y) < 1 Then
                        If mineTypeMatrix.Value(x, y) = 2 Then mineType2 = 1
                        If mineTypeMatrix.Value(x, y) = 3 Then mineType3 = 1
                        If mineTypeMatrix.Value(x, y) = 4 Then mineType4 = 1
                        If mineTypeMatrix.Value(x, y) = 5 Then mineType5 = 1
                        If mineTypeMatrix.Value(x, y) = 1 Then mineType1 = 1
                    End If


                    'LOCATIONS
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then

                        ' The location is the zone's main one when its ID equals the column 6
                        ' value; any other location counts as a secondary one.
                        val7 = game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).ID

                        If val7 = val6 Then
                            'CAPITAL
                            isCapitalLoc = 1
                        Else
                            isOtherLoc = 1
                        End If

                    End If


                    mineMatch = 0
                    foreignCount = 0

                    ' Scans the whole location list for rows at this hex. A row whose column 14 is
                    ' positive and differs from the hex's zone counts as foreign. A row of this
                    ' zone with column 8 equal to 1 sets the discovered flag; otherwise, when a
                    ' mine flag is set, mineMatch needs the row's zone data type (column 4) to be
                    ' 2 and its subtype (column 9) to equal the mining type.
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                        For k = 0 To game.Data.StringListObj(locationListID).Length
                            zoneid = CInt(Val(game.Data.StringListObj(locationListID).Data(k, 0)))
                            num3 = CInt(Val(game.Data.StringListObj(locationListID).Data(k, 3)))
                            num4 = CInt(Val(game.Data.StringListObj(locationListID).Data(k, 4)))
                            num5 = CInt(Val(game.Data.StringListObj(locationListID).Data(k, 14)))
                            locFlag = CInt(Val(game.Data.StringListObj(locationListID).Data(k, 8)))

                            If num5 > 0 And Not (num5 = zoneMatrix.Value(x, y)) And x = num3 And y = num4 Then foreignCount = foreignCount + 1

                            If zoneid = zoneMatrix.Value(x, y) AndAlso (x = num3 And y = num4) Then
                                If locFlag = 1 Then
                                    discoveredFlag = 1

                                ElseIf mineType5 > 0 Or mineType2 > 0 Or mineType3 > 0 Or mineType4 > 0 Or mineType1 > 0 Then

                                    num1 = CInt(Val(game.Data.StringListObj(locationListID).Data(k, 1)))

                                    zoneType = CInt(Val(game.Data.StringListObj(zoneDataListID).GetData(0, num1, 4)))
                                    zoneSubType = CInt(Val(game.Data.StringListObj(zoneDataListID).GetData(0, num1, 9)))

                                    If zoneType = 2 And zoneSubType = 2 And mineType2 > 0 Then mineMatch = 1
                                    If zoneType = 2 And zoneSubType = 5 And mineType5 > 0 Then mineMatch = 1
                                    If zoneType = 2 And zoneSubType = 1 And mineType1 > 0 Then mineMatch = 1
                                    If zoneType = 2 And zoneSubType = 3 And mineType3 > 0 Then mineMatch = 1
                                    If zoneType = 2 And zoneSubType = 4 And mineType4 > 0 Then mineMatch = 1
                                End If

                            End If

                        Next

                    End If

                    ' Sprite numbers come from three tables (main location, other location, plain
                    ' hex), each split by mineMatch. A main or other location with no mine flag
                    ' keeps the base number, and a plain hex with no flag keeps -1 and gets no
                    ' sprite. The numbers are resolved through FindSmallPic in SE_Graphics below.
                    val7 = -1

                    If isCapitalLoc = 1 Then
                        val7 = 121

                        If mineMatch = 0 Then

                            If mineType5 = 1 Then val7 = 117
                            If mineType2 = 1 Then val7 = 116
                            If mineType3 = 1 Then val7 = 149
                            If mineType1 = 1 Then val7 = 153
                            If mineType4 = 1 Then val7 = 163

                        Else

                            If mineType5 = 1 Then val7 = 119
                            If mineType2 = 1 Then val7 = 118
                            If mineType3 = 1 Then val7 = 150
                            If mineType1 = 1 Then val7 = 154
                            If mineType4 = 1 Then val7 = 164

                        End If
                    ElseIf isOtherLoc = 1 Then
                        val7 = 120

                        If mineMatch = 0 Then

                            If mineType5 = 1 Then val7 = 113
                            If mineType2 = 1 Then val7 = 112
                            If mineType3 = 1 Then val7 = 147
                            If mineType1 = 1 Then val7 = 153
                            If mineType4 = 1 Then val7 = 163

                        Else

                            If mineType5 = 1 Then val7 = 115
                            If mineType2 = 1 Then val7 = 114
                            If mineType3 = 1 Then val7 = 148
                            If mineType1 = 1 Then val7 = 154
                            If mineType4 = 1 Then val7 = 164

                        End If

                    Else
                        'NORMAL HEXES

                        If mineType5 = 1 Then val7 = 8
                        If mineType2 = 1 Then val7 = 4
                        If mineType3 = 1 Then val7 = 146
                        If mineType1 = 1 Then val7 = 152
                        If mineType4 = 1 Then val7 = 163

                    End If

                    ' Free folk icons appear only on hexes without a location. Values above 299,
                    ' above 99 and above 0 pick the three tiers, so 150 picks the middle one. A
                    ' hex with no free folk but with a perk whose column 6 is positive gets the
                    ' lowest tier.
                    val8 = -1

                    If game.Data.MapObj(0).HexObj(x, y).Location = -1 Then
                        If freeFolkMatrix.Value(x, y) > 299 Then
                            val8 = 157
                        ElseIf freeFolkMatrix.Value(x, y) > 99 Then
                            val8 = 156
                        ElseIf freeFolkMatrix.Value(x, y) > 0 Then
                            val8 = 155
                        End If

                        If val8 = -1 AndAlso perkMatrix.Value(x, y) > 0 Then
                            pic = CInt(Val(game.Data.StringListObj(perkListID).GetData(0, perkMatrix.Value(x, y), 6)))
                            If pic > 0 Then val8 = 155
                        End If
                    End If

                    ' Marker for hexes that have a foreign location row.
                    pic3 = -1

                    If foreignCount > 0 Then
                        pic3 = 165
                    End If

                    ' Each sprite goes into the first of the three slots still at -1; when all
                    ' three are taken it is dropped. The fill order is mine or location,
                    ' discovered, free folk, foreign, then perk.
                    If val7 > 0 Then

                        ' FindSmallPic turns the picture number into a sprite index; -1 means not
                        ' found, and then no slot is filled.
                        val7 = game.Data.FindSmallPic(val7, "SE_Graphics")
                        If val7 > -1 Then
                            If game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite = val7
                            ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = val7
                            ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = val7
                            End If
                        End If
                    End If

                    If discoveredFlag > 0 Then

                        val7 = game.Data.FindSmallPic(151, "SE_Graphics")
                        If game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1 Then
                            game.Data.MapObj(0).HexObj(x, y).SpecialSprite = val7
                        ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1 Then
                            game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = val7
                        ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1 Then
                            game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = val7
                        End If

                    End If

                    If val8 > 0 Then

                        val8 = game.Data.FindSmallPic(val8, "SE_Graphics")
                        If game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1 Then
                            game.Data.MapObj(0).HexObj(x, y).SpecialSprite = val8
                        ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1 Then
                            game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = val8
                        ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1 Then
                            game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = val8
                        End If

                    End If

                    If pic3 > 0 Then

                        pic3 = game.Data.FindSmallPic(pic3, "SE_Graphics")

                        If pic3 > -1 Then
                            If game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite = pic3
                            ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = pic3
                            ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = pic3
                            End If
                        End If

                    End If

                    'Perk Graphics
                    If perkMatrix.Value(x, y) > 0 Then

                        ' The perk sprite is taken straight from column 6 of the perk row, without
                        ' FindSmallPic. A perk hex that also drew the free folk tier above
                        ' therefore fills two slots.
                        pic = CInt(Val(game.Data.StringListObj(perkListID).GetData(0, perkMatrix.Value(x, y), 6)))

                        If pic > 0 Then
                            If game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite = pic
                            ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = pic
                            ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = pic
                            End If

                        End If
                    End If

                Next

            Next
        End If


        ' Stores the current credits as startCredits for the viewing regime, after every step
        ' above has run.
        val1 = CInt(Val(game.Data.StringListObj(stRegVar).GetData2(0, displayregimeid, 1, "credits", 2)))
        game.Data.StringListObj(stRegVar).SetData2(0, displayregimeid, 1, "startCredits", 2, val1, True)

        ' Secretary state is reset for the viewing regime, then Helper_Advice runs.
        Helper_ResetSecretary(displayregimeid)
        Helper_Advice()

        ' The rule list is the one named by RuleVar 441.
        Dim ruleListNr As Integer = CInt(Val(game.Data.RuleVar(441)))
        Dim ruleListID As Integer = game.HandyFunctionsObj.GetStringListByID(ruleListNr)

        Dim skystationListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 191, 0, 0))
        Dim unitSupplyListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(defaultstr, 196, 0, 0))

        Dim rowLocId, rowValue, stationType, supplyRow As Integer

        ' Read backwards so RemoveRow keeps the lower indexes valid. A row is removed when column
        ' 11 is a positive location id whose skystation row has type 4 in column 3, and column 12
        ' names a unit supply row whose column 26 equals the viewing regime id.
        For i = game.Data.StringListObj(ruleListID).Length To 0 Step -1
            rowLocId = CInt(Val(game.Data.StringListObj(ruleListID).Data(i, 11)))
            If rowLocId > 0 Then
                rowValue = CInt(Val(game.Data.StringListObj(ruleListID).Data(i, 12)))
                stationType = CInt(Val(game.Data.StringListObj(skystationListID).GetData(0, rowLocId, 3)))

                If stationType > 0 AndAlso stationType = 4 Then

                    ' The column 12 value of the rule row is the key into the unit supply list.
                    supplyRow = rowValue
                    val2 = CInt(Val(game.Data.StringListObj(unitSupplyListID).GetData(0, supplyRow, 26)))

                    If val2 = game.Data.RegimeObj(game.Data.Turn).id Then game.Data.StringListObj(ruleListID).RemoveRow(i)

                End If

            End If
        Next

    End Sub


End Class
