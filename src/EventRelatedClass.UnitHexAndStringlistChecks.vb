' Reads game state through a set of query functions and returns each answer as a number or a
' string. Between them they cover map hexes, units, regimes, locations, string lists, round dates
' and text measurement. Most take four parameters and ignore the ones they do not need. Missing
' data comes back as a fixed value instead of an error: -1, 0, 999 or an empty string. The
' map-scanning functions read the map chosen by game.EditObj.EventMap, while the hex name,
' location and unit-list lookups always read map 0. CheckStringlistID keeps a lookup cache in
' tempStringListId, guarded by tempStringListSet, and reuses it across calls.
Imports System.Math
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Sums the power points of units on hexes whose AreaCode in slot areaslot equals areacode.
    ''' With areaslot -1, every hex on the map counts. A unit counts if its own regime matches, if
    ''' its regime's UberRegime matches, or if regime is -1. When val4 is above 0, True goes as the
    ''' second GetPowerPtsAbsolute argument; otherwise False goes.
    ''' </summary>
    Public Function Checkpowerpointsinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regime As Integer, ByVal val4 As Integer) As Integer
        Dim x, y, z, w As Integer
        Checkpowerpointsinarea = 0
        ' MapWidth and MapHeight act as the last valid indices, so both loops include them.
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If areaslot = -1 Then
                    ' UnitCounter is the last index used in UnitList, so a counter of -1 runs no
                    ' iterations and that hex adds nothing.
                    For w = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                        z = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(w)
                        ' The Or operators do not short-circuit, so the regime lookup for the
                        ' unit's UberRegime runs even when regime is -1.
                        If game.Data.UnitObj(z).Regime = regime Or game.Data.RegimeObj(game.Data.UnitObj(z).Regime).UberRegime = regime Or regime = -1 Then
                            If val4 > 0 Then
                                Checkpowerpointsinarea += game.HandyFunctionsObj.GetPowerPtsAbsolute(z, True, True)
                            Else
                                Checkpowerpointsinarea += game.HandyFunctionsObj.GetPowerPtsAbsolute(z, False, True)
                            End If
                        End If
                    Next
                ElseIf game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                    ' Same accumulation as the whole-map branch, but only hexes in the chosen area
                    ' reach it.
                    For w = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                        z = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(w)
                        If game.Data.UnitObj(z).Regime = regime Or game.Data.RegimeObj(game.Data.UnitObj(z).Regime).UberRegime = regime Or regime = -1 Then
                            If val4 > 0 Then
                                Checkpowerpointsinarea += game.HandyFunctionsObj.GetPowerPtsAbsolute(z, True, True)
                            Else
                                Checkpowerpointsinarea += game.HandyFunctionsObj.GetPowerPtsAbsolute(z, False, True)
                            End If
                        End If
                    Next
                End If

            Next
        Next
        Return Checkpowerpointsinarea
    End Function
    ''' <summary>
    ''' Returns the total Qty of subformations of type sftype held by units on hex (x, y), with -1
    ''' meaning any type or any regime. The map loops only serve to find that one hex. A coordinate
    ''' outside the map matches nothing and gives 0.
    ''' </summary>
    Public Function Checksftypeinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        Dim teller As Integer
        Checksftypeinxy = 0
        For x2 As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y2 As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If x2 = x And y2 = y Then
                    For teller = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).UnitCounter
                        Dim id As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).UnitList(teller)
                        If game.Data.UnitObj(id).Regime = regime Or regime = -1 Then
                            ' Walks the unit's SFList from SFCount down to 0. The order has no
                            ' effect on the sum.
                            For a As Integer = game.Data.UnitObj(id).SFCount To 0 Step -1
                                Dim sf As Integer = game.Data.UnitObj(id).SFList(a)
                                If game.Data.SFObj(sf).Type = sftype Or sftype = -1 Then
                                    Checksftypeinxy += game.Data.SFObj(sf).Qty
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Reads RuleVar(nr) as an integer. When m100 is 1, the value is scaled by 100 before Int
    ''' truncates it, so 0.257 gives 25 instead of 0. The last two parameters are ignored.
    ''' </summary>
    Public Function Checkrulevar(ByVal nr As Integer, ByVal m100 As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        If m100 = 1 Then
            Checkrulevar = Int(game.Data.RuleVar(nr) * 100)
        Else
            Checkrulevar = Int(game.Data.RuleVar(nr))
        End If
    End Function

    ''' <summary>
    ''' Counts the kills recorded for regime regnr over rounds 1 through game.Data.Round. type -1
    ''' selects all subformation types, type 0 to 999 selects that exact type index, and type 1000
    ''' or more selects every type whose UnitGroup equals type minus 1000. For example, 1003 covers
    ''' all types in unit group 3. round -1 sums every round. report 0 counts kills, report 1
    ''' weights them by the type's PowerPts, and any other report value leaves the result at 0.
    ''' </summary>
    Public Function CheckRegimeKills(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim a2 As Integer
        CheckRegimeKills = 0
        For i As Integer = 1 To game.Data.Round
            For a2 = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = a2 Or (type >= 1000 And (type - 1000) = game.Data.SFTypeObj(a2).UnitGroup) Then
                    If round = -1 Or i = round Then
                        If report = 0 Then
                            CheckRegimeKills += game.Data.RegimeObj(regnr).SKills(a2, i)
                        ElseIf report = 1 Then
                            CheckRegimeKills += game.Data.RegimeObj(regnr).SKills(a2, i) * game.Data.SFTypeObj(a2).PowerPts
                        End If
                    End If
                End If
            Next
        Next


    End Function
    ''' <summary>
    ''' Same filters and report modes as CheckRegimeKills, applied to the SLoss table of losses
    ''' instead of kills.
    ''' </summary>
    Public Function CheckRegimeLosses(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim a2 As Integer
        CheckRegimeLosses = 0
        For i As Integer = 1 To game.Data.Round
            For a2 = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = a2 Or (type >= 1000 And (type - 1000) = game.Data.SFTypeObj(a2).UnitGroup) Then
                    If round = -1 Or i = round Then
                        If report = 0 Then
                            CheckRegimeLosses += game.Data.RegimeObj(regnr).SLoss(a2, i)
                        ElseIf report = 1 Then
                            CheckRegimeLosses += game.Data.RegimeObj(regnr).SLoss(a2, i) * game.Data.SFTypeObj(a2).PowerPts
                        End If
                    End If
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Sums SProd for regime regnr, using the same round and report rules as CheckRegimeKills. The
    ''' unit-group form of type (1000 and up) is not accepted here.
    ''' </summary>
    Public Function CheckRegimeProduction(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim a2 As Integer
        CheckRegimeProduction = 0
        For i As Integer = 1 To game.Data.Round
            For a2 = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = a2 Then
                    If round = -1 Or i = round Then
                        If report = 0 Then
                            CheckRegimeProduction += game.Data.RegimeObj(regnr).SProd(a2, i)
                        ElseIf report = 1 Then
                            ' With report 1, the index a2 is read as an item type. Only item types
                            ' linked to a subformation type through IsSFType contribute, weighted
                            ' by that subformation type's PowerPts. Other item types add nothing
                            ' in this mode.
                            If game.Data.ItemTypeObj(a2).IsSFType > -1 Then
                                CheckRegimeProduction += game.Data.RegimeObj(regnr).SProd(a2, i) * game.Data.SFTypeObj(game.Data.ItemTypeObj(a2).IsSFType).PowerPts
                            End If

                        End If

                    End If
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Returns the regime counter unchanged, and all four arguments are ignored.
    ''' </summary>
    Public Function CheckRegimeCount(ByVal val1 As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal report As Integer) As Integer
        Return game.Data.RegimeCounter
    End Function
    ''' <summary>
    ''' Counts the action cards held by regime reg that match category cat and color scheme col,
    ''' with -1 as a wildcard for either.
    ''' </summary>
    Public Function CheckTotalActioncards(ByVal reg As Integer, ByVal cat As Integer, ByVal col As Integer, ByVal report As Integer) As Integer
        Dim id As Integer
        Dim sLoop As Integer
        CheckTotalActioncards = 0

        ' With reg -1, the global card counter plus one is returned, and the filters do not apply.
        If reg = -1 Then
            Return game.Data.ActionCardCounter + 1
        End If

        For sLoop = 0 To game.Data.RegimeObj(reg).ActionCardCounter
            id = game.Data.RegimeObj(reg).ActionCard(sLoop)
            If (game.Data.ActionCardObj(id).Category = cat Or cat = -1) AndAlso (game.Data.ActionCardObj(id).ColorScheme = col Or col = -1) Then
                CheckTotalActioncards += 1
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns 1 when (x2, y2) is one of the six hexes that HexNeighbour gives for (x, y) on the
    ''' event map, and 0 otherwise. If no neighbour matches, the function falls through and VB
    ''' returns its default of 0.
    ''' </summary>
    Public Function CheckIfNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        ' Only the first coordinate is bounds-checked. An off-map origin answers 0 before
        ' HexNeighbour is called.
        If x < 0 Or y < 0 Then
            Return 0
        End If
        If x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then
            Return 0
        End If
        For i As Integer = 1 To 6
            Dim xy As Coordinate
            xy = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, i)
            If xy.x = x2 And xy.y = y2 Then
                Return 1
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the Distance result between two hexes, both taken on the event map, with 9999 passed
    ''' as the final argument. An off-map first coordinate returns 999 instead.
    ''' </summary>
    Public Function CheckDistance(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        If x < 0 Or y < 0 Then
            Return 999
        End If
        If x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then
            Return 999
        End If
        Return game.HandyFunctionsObj.Distance(x, y, game.EditObj.EventMap, x2, y2, game.EditObj.EventMap, 9999)
    End Function

    ''' <summary>
    ''' Prefers the name of the location on the hex and falls back to the hex's own Name when
    ''' Location is -1. It always reads map 0; x2 and y2 are ignored.
    ''' </summary>
    Public Function CheckHexName(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As String
        If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Name
        Else
            Return game.Data.MapObj(0).HexObj(x, y).Name
        End If
    End Function
    Public Function CheckLocName(ByVal nr As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As String
        Return game.Data.LocObj(nr).Name
    End Function

    ''' <summary>
    ''' Returns the location slot on map 0 at (x, y), or -1 as stored when the hex has none.
    ''' CheckHexLocNr2 reads the second location field the same way.
    ''' </summary>
    Public Function CheckHexLocNr(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(0).HexObj(x, y).Location
    End Function
    Public Function CheckHexLocNr2(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(0).HexObj(x, y).Location2
    End Function
    Public Function CheckHexUnitCounter(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(0).HexObj(x, y).UnitCounter
    End Function
    ''' <summary>
    ''' Returns the unit slot at index slot in the hex's UnitList on map 0. Use CheckHexUnitCounter
    ''' for the last valid index.
    ''' </summary>
    Public Function CheckHexUnit(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(0).HexObj(x, y).UnitList(slot)
    End Function
    ''' <summary>
    ''' Like Checksftypeinxy, but filters by the subformation type's UnitGroup and sums PowerPts
    ''' times Qty instead of plain Qty. For example, 3 subformations of a type worth 4 power points
    ''' add 12.
    ''' </summary>
    Public Function Checksftypegroupinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftypegroup As Integer, ByVal regime As Integer) As Integer
        Dim teller As Integer
        Checksftypegroupinxy = 0
        For x2 As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y2 As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If x2 = x And y2 = y Then
                    For teller = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).UnitCounter
                        Dim id As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).UnitList(teller)
                        If game.Data.UnitObj(id).Regime = regime Or regime = -1 Then
                            For a As Integer = game.Data.UnitObj(id).SFCount To 0 Step -1
                                Dim sf As Integer = game.Data.UnitObj(id).SFList(a)
                                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                    Checksftypegroupinxy += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts * game.Data.SFObj(sf).Qty
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Converts the regime's ResField flag for research res into 1 or 0.
    ''' </summary>
    Public Function CheckResearch(ByVal reg As Integer, ByVal res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.RegimeObj(reg).ResField(res) Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Function CheckAISpeed(ByVal reg As Integer, ByVal res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(reg).ProdBonus
    End Function

    Public Function CheckTotalUnits(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitCounter
    End Function
    ''' <summary>
    ''' Returns the owning regime of unit slot dat1. A dat1 of -1 returns -1 instead of indexing
    ''' UnitObj.
    ''' </summary>
    Public Function CheckUnitOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If dat1 = -1 Then
            Return -1
        End If
        Return game.Data.UnitObj(dat1).Regime
    End Function
    Public Function CheckAICombatMod(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(dat1).AIHelpCombat
    End Function
    ''' <summary>
    ''' Predefined units (PreDef above -1) and units without a regime return -1. Otherwise TempOwner
    ''' wins whenever it is set, and Regime is returned only when TempOwner is -1.
    ''' </summary>
    Public Function CheckUnittempOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).PreDef > -1 Then
            Return -1
        End If
        If game.Data.UnitObj(dat1).Regime > -1 Then
            If game.Data.UnitObj(dat1).TempOwner = -1 Then
                Return game.Data.UnitObj(dat1).Regime
            Else
                Return game.Data.UnitObj(dat1).TempOwner
            End If
        End If
        Return -1
    End Function
    ''' <summary>
    ''' With dat2 -1, asks whether location loc can produce anything this turn. Otherwise asks about
    ''' item type dat2 using CanProduceItem's result field. Either answer becomes 1 or 0.
    ''' </summary>
    Public Function CheckCanLocProduce(ByVal loc As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If dat2 = -1 Then
            If game.HandyFunctionsObj.CanLocProduce(loc, game.Data.Turn) = True Then
                Return 1
            Else
                Return 0
            End If
        Else
            If game.HandyFunctionsObj.CanProduceItem(loc, game.Data.Turn, dat2, -1, False, True).result = True Then
                Return 1
            Else
                Return 0
            End If
        End If

    End Function
    Public Function CheckUnitX(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).X
    End Function
    Public Function CheckUnitY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).Y
    End Function
    Public Function CheckUnitHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).HQ
    End Function
    Public Function CheckUnitHQChanged(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).DidHQ = True Then
            Return 1
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Returns the historical unit's ID, not its slot. CheckFirstUnitWithHistoricalNr accepts that
    ''' ID and converts it back to a slot. A unit without a historical entry returns -1.
    ''' </summary>
    Public Function CheckUnithistorical(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).Historical > -1 Then
            Return game.Data.HistoricalUnitObj(game.Data.UnitObj(dat1).Historical).ID
        Else
            Return -1
        End If

    End Function

    Public Function CheckUnitishq(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).IsHQ = True Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns regime dat1's stored relation value toward regime dat2.
    ''' </summary>
    Public Function CheckRelation(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(dat1).RegimeRel(dat2)
    End Function

    ''' <summary>
    ''' Returns 1 if dat2 is dat1 or one of its HQ ancestors. It climbs one HQ link per pass,
    ''' starting from dat1. For example, with unit 5 under HQ 8 under HQ 12, asking for 12 fails the
    ''' check at 5, moves to 8, then sees 8's HQ is 12 and returns 1.
    ''' </summary>
    Public Function CheckUnitInHqChain(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim counter As Integer
        ' A unit with no HQ never enters the loop, so it returns 0 even when dat1 equals dat2.
        While game.Data.UnitObj(dat1).HQ > -1
            counter += 1
            ' The 99-step cap stops the walk if the HQ links ever form a cycle, returning 0
            ' instead of looping forever.
            If counter > 99 Then
                Return 0
            End If
            If dat1 = dat2 Then
                Return 1
            End If
            If game.Data.UnitObj(dat1).HQ = dat2 Then
                Return 1
            End If
            dat1 = game.Data.UnitObj(dat1).HQ
        End While
        Return 0
    End Function
    ''' <summary>
    ''' Len returns 0 for Nothing as well as for an empty string.
    ''' </summary>
    Public Function CheckStringLength(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return Len(dat1)
    End Function
    Public Function CheckUnitHQPower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.HandyFunctionsObj.Gethqpow(dat1, False)
    End Function
    ''' <summary>
    ''' Each flag that is above 0 adds one GetUnitRecon reading: mode 0 for dat2, mode 1 for dat3
    ''' and mode 2 for dat4. Mode 2 passes False instead of True. With no flags set, the result is
    ''' 0.
    ''' </summary>
    Public Function CheckUnitRecon(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        CheckUnitRecon = 0
        If dat2 > 0 Then
            CheckUnitRecon += game.HandyFunctionsObj.GetUnitRecon(dat1, 0, True)
        End If
        If dat3 > 0 Then
            CheckUnitRecon += game.HandyFunctionsObj.GetUnitRecon(dat1, 1, True)
        End If
        If dat4 > 0 Then
            CheckUnitRecon += game.HandyFunctionsObj.GetUnitRecon(dat1, 2, False)
        End If
    End Function
    ''' <summary>
    ''' dat2 selects the measure. 0 gives the staff percentage, 1 gives the combat modifier times
    ''' 100 and 2 gives the morale modifier times 100, so a modifier of 1.25 yields 125. Any other
    ''' dat2 falls through to the default 0.
    ''' </summary>
    Public Function CheckUnitStaffPercent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If dat2 = 0 Then
            Return game.HandyFunctionsObj.GetStaffPercent(dat1, False, 0, 0)
        ElseIf dat2 = 1 Then
            Return CInt(100 * game.HandyFunctionsObj.GetStaffCombatMod(dat1))
        ElseIf dat2 = 2 Then
            Return CInt(100 * game.HandyFunctionsObj.GetStaffMoraleMod(dat1))
        End If
    End Function

    ''' <summary>
    ''' Builds the calendar label for round roundNr. The start date is made from DateTime's minimum
    ''' value (1 January of year 1) by adding StartData's year, month and day minus one each.
    ''' </summary>
    Public Function CheckGetDateStringForRoundX(ByVal roundNr As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As String
        ' AlternateRound2 of 0 or more means each round lasts that many hours, and the result
        ' includes the hour. For example, a start at hour 6 with 12 hours per round reaches round
        ' 3 at 24 hours later, the next day at 6:00. A value of 0 still takes this branch and
        ' repeats the start time every round.
        If game.Data.AlternateRound2 > -1 Then
            Dim currentDate As Date = Nothing
            currentDate = currentDate.AddYears(game.Data.StartData.Year - 1)
            currentDate = currentDate.AddMonths(game.Data.StartData.Month - 1)
            currentDate = currentDate.AddDays(game.Data.StartData.Day - 1)
            currentDate = currentDate.AddHours(game.Data.StartData.Hour)

            Dim tempTimeSpan2 As TimeSpan
            tempTimeSpan2 = New TimeSpan(0, (roundNr - 1) * game.Data.AlternateRound2, 0, 0)
            currentDate = currentDate.Add(tempTimeSpan2)

            ' Str puts a leading space before positive numbers, so every part is trimmed. Only the
            ' first three characters of GetMonth's text are kept.
            Return Trim(Str(currentDate.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(currentDate.Month), 3) & " " & Trim(Str(currentDate.Year)) & " " & Trim(Str(currentDate.Hour)) & ":00"
        Else
            Dim currentDate As Date = Nothing
            currentDate = currentDate.AddYears(game.Data.StartData.Year - 1)
            currentDate = currentDate.AddMonths(game.Data.StartData.Month - 1)
            currentDate = currentDate.AddDays(game.Data.StartData.Day - 1)
            ' An AlternateRound of 31 means one calendar month per round through AddMonths.
            ' AddMonths keeps the day but clamps it to the end of a shorter month. Any other value
            ' counts that many days per round, so 7 days at round 4 adds 21 days.
            If game.Data.AlternateRound = 31 Then
                currentDate = currentDate.AddMonths((roundNr - 1) * 1)
            Else
                Dim tempTimeSpan As TimeSpan
                tempTimeSpan = New TimeSpan((roundNr - 1) * game.Data.AlternateRound, 0, 0, 0)
                currentDate = currentDate.Add(tempTimeSpan)
            End If

            Return Trim(Str(currentDate.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(currentDate.Month), 3) & "." & Trim(Str(currentDate.Year))
        End If
    End Function
    ''' <summary>
    ''' Always returns 0 and ignores all arguments.
    ''' </summary>
    Public Function CheckSubProduct(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Formats the date as day/month/year without padding. A month or year of 0 returns only the
    ''' day, which lets a bare round number pass through. When AlternateRound2 is above 0, the hour
    ''' is appended as " h:00".
    ''' </summary>
    Public Function CheckGetDateString(ByVal day As Integer, ByVal month As Integer, ByVal year As Integer, ByVal hours As Integer) As String
        If month = 0 Or year = 0 Then
            Return day.ToString
        Else
            Dim outstr As String = day.ToString
            outstr = outstr & "/"
            outstr = outstr & month.ToString
            outstr = outstr & "/"
            outstr = outstr & year.ToString
            If game.Data.AlternateRound2 > 0 Then
                outstr = outstr & " " & hours.ToString & ":00"
            End If
            Return outstr
        End If
    End Function
    ''' <summary>
    ''' Returns the date label for the current round, computed the same way as the day-based branch
    ''' of CheckGetDateStringForRoundX.
    ''' </summary>
    Public Function CheckGetCurrentDateString(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        Dim currentDate As Date = Nothing
        currentDate = New Date()
        Dim tempTimeSpan As TimeSpan = New TimeSpan()
        ' With AlternateRound below 1, no calendar is computed and the round number is returned as
        ' text. Both inner branches give the same string.
        If game.Data.AlternateRound < 1 Then
            If game.Data.AlternateRound2 > 0 Then
                Return game.Data.Round.ToString
            Else
                Return game.Data.Round.ToString
            End If
        End If
        currentDate = currentDate.AddYears(game.Data.StartData.Year - 1)
        currentDate = currentDate.AddMonths(game.Data.StartData.Month - 1)
        currentDate = currentDate.AddDays(game.Data.StartData.Day - 1)
        If game.Data.AlternateRound = 31 Then
            currentDate = currentDate.AddMonths((game.Data.Round - 1) * 1)
        Else
            tempTimeSpan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            currentDate = currentDate.Add(tempTimeSpan)
        End If
        ' Hours is passed as 0, so when AlternateRound2 is above 0 the label ends in " 0:00".
        Return CheckGetDateString(currentDate.Day, currentDate.Month, currentDate.Year, 0)
    End Function
    ''' <summary>
    ''' Returns the commander's staff size as a percentage of the HQ group's power points, capped at
    ''' 100. For example, StaffSize 30 against 120 group points gives 25. Non-HQ units and
    ''' historical units with no staff return 0. An HQ without a historical entry falls through to
    ''' the default 0.
    ''' </summary>
    Public Function CheckUnitCommanderStaffPercent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If Not game.Data.UnitObj(dat1).IsHQ Then
            Return 0
        End If
        If game.Data.UnitObj(dat1).Historical > -1 Then
            Dim Historical As Integer = game.Data.UnitObj(dat1).Historical
            If game.Data.HistoricalUnitObj(Historical).StaffSize > 0 Then
                ' Max(1, …) keeps the division defined when the group has no power points.
                Return Min(100, CInt(100 * (game.Data.HistoricalUnitObj(Historical).StaffSize / Max(1, game.HandyFunctionsObj.GetGroupPowerPoints(dat1)))))
            Else
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' dat1 arrives as a historical unit ID, the same value CheckUnithistorical returns, and is
    ''' first turned into a slot. The lowest-numbered non-predefined unit using that slot wins, and
    ''' -1 means none does.
    ''' </summary>
    Public Function CheckFirstUnitWithHistoricalNr(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        dat1 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Historical = dat1 Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the Type of the first location on event-map hex (dat1, dat2), or -1 when there is
    ''' none. CheckLocTypeXY2 does the same for the second location field.
    ''' </summary>
    Public Function CheckLocTypeXY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location).Type
        Else
            Return -1
        End If
    End Function
    Public Function CheckLocTypeXY2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location2 > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location2).Type
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Returns the structural points of the hex's first location, or 0 when the hex has none.
    ''' </summary>
    Public Function CheckStrucPtsXY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location).StructuralPts
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Picks regime reg's nearest non-predefined HQ that has a historical entry with a commander
    ''' name, measured to (x, y) on the event map. The unit's own map is used as the start of the
    ''' distance.
    ''' </summary>
    Public Function CheckClosestCommanderUnit(ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal y2 As Integer) As Integer
        Dim nr As Integer
        Dim dist As Integer
        Dim bestdist As Integer = 9999
        Dim bestnr As Integer = -1
        For nr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(nr).Regime = reg Then
                If game.Data.UnitObj(nr).PreDef = -1 Then
                    If game.Data.UnitObj(nr).IsHQ Then
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If Len(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).CommanderName) > 0 Then
                                dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y, game.Data.UnitObj(nr).Map, x, y, game.EditObj.EventMap, 9999)
                                ' The strict comparison keeps the lowest slot on ties. Because
                                ' bestdist starts at 9999, a distance of 9999 or more is never
                                ' chosen, and -1 comes back when nothing qualifies.
                                If dist < bestdist Then
                                    bestdist = dist
                                    bestnr = nr
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return bestnr
    End Function
    ''' <summary>
    ''' Resolves a library-relative string list id in library libName into the list's global ID. A
    ''' list matches when its LibId.id equals id, or when LibId.id is -1 and the list's own ID
    ''' equals id. Library names are compared trimmed and lowercased. It returns -1 when no list
    ''' matches.
    ''' </summary>
    Public Function CheckStringlistID(ByVal libName As String, ByVal id As Integer, Optional ByVal dat3 As Integer = 0, Optional ByVal dat4 As Integer = 0) As Integer
        Dim tempStr As Integer
        Dim tempLib As Integer
        ' When Product is below 7 or Round is below 1, it scans linearly and clears
        ' tempStringListSet. Clearing the flag makes the next call on the other path rebuild the
        ' cache from the current lists.
        If game.Data.Product < 7 Or game.Data.Round < 1 Then
            tempStringListSet = False
            For sLoop As Integer = 0 To game.Data.StringListCounter
                If (game.Data.StringListObj(sLoop).LibId.libSlot > -1) AndAlso (game.Data.StringListObj(sLoop).LibId.id = id Or (game.Data.StringListObj(sLoop).LibId.id = -1 And game.Data.StringListObj(sLoop).ID = id)) Then
                    If Trim(LCase(game.Data.LibraryObj(game.Data.StringListObj(sLoop).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                        Return game.Data.StringListObj(sLoop).ID
                    End If
                End If
            Next
        Else
            If Not tempStringListSet Then
                ' Finds the largest id used as a library id or a list ID, to size the cache.
                ' StringIDCounter is raised to the largest list ID seen along the way.
                tempStr = game.Data.StringIDCounter
                For sLoop As Integer = 0 To game.Data.StringListCounter
                    If game.Data.StringListObj(sLoop).LibId.id > tempStr Then
                        tempStr = game.Data.StringListObj(sLoop).LibId.id
                    End If
                    If game.Data.StringListObj(sLoop).ID > tempStr Then
                        tempStr = game.Data.StringListObj(sLoop).ID
                        game.Data.StringIDCounter = tempStr
                    End If
                Next
                ' The cache maps a library slot and library-relative id to a list slot. A stored 0
                ' is read as empty, so a match held by list slot 0 is only found by the linear
                ' scan below.
                ReDim tempStringListId(game.Data.LibraryCounter, tempStr + 1)
                For sLoop As Integer = 0 To game.Data.StringListCounter

                    If game.Data.StringListObj(sLoop).LibId.libSlot > -1 Then
                        ' An explicit positive library id always claims its cell, and a later list
                        ' overwrites an earlier one.
                        If game.Data.StringListObj(sLoop).LibId.id > 0 Then
                            tempStringListId(game.Data.StringListObj(sLoop).LibId.libSlot, game.Data.StringListObj(sLoop).LibId.id) = sLoop
                        ElseIf game.Data.StringListObj(sLoop).LibId.id = -1 Then
                            ' Lists whose library id is -1 are keyed by their own ID and only fill
                            ' a cell that is still empty. A cell already taken by an earlier list
                            ' stays unchanged.
                            If tempStringListId(game.Data.StringListObj(sLoop).LibId.libSlot, game.Data.StringListObj(sLoop).ID) < 1 Then
                                tempStringListId(game.Data.StringListObj(sLoop).LibId.libSlot, game.Data.StringListObj(sLoop).ID) = sLoop
                            End If
                        End If
                    End If
                Next sLoop
                tempStringListSet = True
            End If


            tempLib = game.Data.FindLibraryLowCase(libName)
            If tempLib > -1 Then
                ' An id outside the cache bounds throws, the empty Catch swallows it, and the
                ' linear scan that follows gives the answer.
                Try
                    tempStr = tempStringListId(tempLib, id)
                    If tempStr > 0 Then
                        tempStr = game.Data.StringListObj(tempStr).ID
                        Return tempStr
                    End If
                Catch
                End Try
            End If
            ' Cache misses, unknown library names and list slot 0 all end up in this scan, which
            ' uses the same match rules as the first path.
            For sLoop As Integer = 0 To game.Data.StringListCounter
                If (game.Data.StringListObj(sLoop).LibId.libSlot > -1) AndAlso (game.Data.StringListObj(sLoop).LibId.id = id Or (game.Data.StringListObj(sLoop).LibId.id = -1 And game.Data.StringListObj(sLoop).ID = id)) Then
                    If Trim(LCase(game.Data.LibraryObj(game.Data.StringListObj(sLoop).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                        Return game.Data.StringListObj(sLoop).ID
                    End If
                End If
            Next
        End If

        Return -1
    End Function
    ''' <summary>
    ''' Returns the cell at (row, col) of the list with global ID id, or "" when the list is missing
    ''' or the indices fall outside it. Length and Width act as the last valid row and column.
    ''' </summary>
    Public Function CheckStringlist(ByVal id As Integer, ByVal row As Integer, ByVal col As Integer, ByVal y2 As Integer) As String
        Dim slot As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If slot > -1 Then
            If game.Data.StringListObj(slot).Length < row Or row < 0 Then
                Return ""
            End If
            If game.Data.StringListObj(slot).Width < col Or col < 0 Then
                Return ""
            End If
        Else
            Return ""
        End If
        ' A cell that is Nothing is stored back as "", so the list itself is changed and later
        ' reads see a string.
        If IsNothing(game.Data.StringListObj(slot).Data(row, col)) Then
            game.Data.StringListObj(slot).Data(row, col) = ""
        End If
        Return game.Data.StringListObj(slot).Data(row, col)
    End Function
    ''' <summary>
    ''' Returns the Weight of item itemId held at location slot locslot. Having no item list, or no
    ''' matching entry, returns 0. The other FindNr arguments are passed as -1, and the last two
    ''' parameters are ignored.
    ''' </summary>
    Public Function CheckLocationItem(ByVal locslot As Integer, ByVal itemId As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Dim nr As Integer
        If IsNothing(game.Data.LocObj(locslot).items) Then
            Return 0
        End If

        nr = game.Data.LocObj(locslot).items.list.FindNr(itemId, -1, -1, -1, -1, -1)
        If nr < 0 Then
            Return 0
        End If
        Return game.Data.LocObj(locslot).items.list.Weight(nr)


    End Function
    ''' <summary>
    ''' Same lookup as CheckLocationItem, but reads the item list of unit slot unitslot.
    ''' </summary>
    Public Function CheckUnitItem(ByVal unitslot As Integer, ByVal itemId As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Dim nr As Integer
        If IsNothing(game.Data.UnitObj(unitslot).items) Then
            Return 0
        End If

        nr = game.Data.UnitObj(unitslot).items.list.FindNr(itemId, -1, -1, -1, -1, -1)
        If nr < 0 Then
            Return 0
        End If
        Return game.Data.UnitObj(unitslot).items.list.Weight(nr)


    End Function

    ''' <summary>
    ''' Converts a regime slot into its id. CheckRegimeSlot does the reverse.
    ''' </summary>
    Public Function CheckRegimeID(ByVal slot As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Return game.Data.RegimeObj(slot).id


    End Function
    ''' <summary>
    ''' Converts a location slot into its ID. CheckLocationSlot does the reverse.
    ''' </summary>
    Public Function CheckLocationID(ByVal slot As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Return game.Data.LocObj(slot).ID


    End Function
    ''' <summary>
    ''' Linear search for the first location whose ID equals id, returning its slot or -1.
    ''' </summary>
    Public Function CheckLocationSlot(ByVal id As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer

        For i As Integer = 0 To game.Data.LocCounter
            If game.Data.LocObj(i).ID = id Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Linear search for the first regime whose id equals id, returning its slot or -1.
    ''' </summary>
    Public Function CheckRegimeSlot(ByVal id As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer

        For i As Integer = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).id = id Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Sums column col2 of the list with ID id. With col -1, every row counts; otherwise only rows
    ''' whose numeric value in column col equals colvalue count. A missing list returns -1. Val
    ''' reads leading digits and turns blank or non-numeric text into 0, so blank key cells match
    ''' colvalue 0. For example, rows ("2","5") and ("2","7") with col 0, colvalue 2 and col2 1 give
    ''' 12.
    ''' </summary>
    Public Function CheckStringlistTotal(ByVal id As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Dim slot As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        Dim i As Integer
        Dim total As Integer
        If slot = -1 Then
            Return -1
        End If
        For i = 0 To game.Data.StringListObj(slot).Length
            If col = -1 Then
                total += CInt(Val(game.Data.StringListObj(slot).Data(i, col2)))
            Else
                If CInt(Val(game.Data.StringListObj(slot).Data(i, col))) = colvalue Then
                    total += CInt(Val(game.Data.StringListObj(slot).Data(i, col2)))
                End If
            End If
        Next
        Return total
    End Function
    ''' <summary>
    ''' Finds the first row whose column 0 equals row and returns its column col. An unmatched key,
    ''' a missing list or a col out of range returns "". As in CheckStringlist, a Nothing cell is
    ''' written back as "".
    ''' </summary>
    Public Function CheckStringlistQuick(ByVal id As Integer, ByVal row As String, ByVal col As Integer, ByVal y2 As Integer) As String
        Dim slot As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If slot > -1 Then
            If game.Data.StringListObj(slot).Width < col Or col < 0 Then
                Return ""
            End If
        Else
            Return ""
        End If

        For i As Integer = 0 To game.Data.StringListObj(slot).Length
            If game.Data.StringListObj(slot).Data(i, 0) = row Then
                If IsNothing(game.Data.StringListObj(slot).Data(i, col)) Then
                    game.Data.StringListObj(slot).Data(i, col) = ""
                End If
                Return game.Data.StringListObj(slot).Data(i, col)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds a one-off UDSPartClass around the text s only to measure it, and returns the height
    ''' from DoJustCheckHeight. Nothing is kept after the call.
    ''' </summary>
    Public Function CheckTextHeight(ByVal s As String, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Dim part As New UDSPartClass(game, 0, 0, s, Nothing, 0, 0, True, True, False, False, False, False)
        Return part.DoJustCheckHeight(False)
    End Function

    ''' <summary>
    ''' Same one-off measurement part as CheckTextHeight, returning the width instead.
    ''' </summary>
    Public Function CheckTextWidth(ByVal s As String, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Dim part As New UDSPartClass(game, 0, 0, s, Nothing, 0, 0, True, True, False, False, False, False)
        Return part.DoJustCheckWidth()
    End Function

    ''' <summary>
    ''' Measures s through a throwaway DynamicArea built with the fixed sizes passed here and
    ''' returns its height.
    ''' </summary>
    Public Function CheckDynamicTextHeight(ByVal s As String, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Dim part As New DynamicArea(game, 540, 500, s, Nothing, 0, 0, True, True, False)
        Return part.DoJustCheckHeight()
    End Function

End Class
