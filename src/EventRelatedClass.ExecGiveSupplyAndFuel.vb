Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 30: pts supply for hex x,y of the event map. The units standing there (PreDef -1) share
    ''' it evenly; a hex without units but with a location puts it in the location's store.
    ''' </summary>
    Public Sub ExecGiveSupply(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim tmap, a, unr, share, cnt, loc As Integer

        ' Supply always goes to the hex on the editor's current event map, and the bounds checks
        ' below read that map's dimensions.
        tmap = game.EditObj.EventMap
        If x < 0 Or y < 0 Then Exit Sub
        ' The comparison is strict, so x equal to MapWidth or y equal to MapHeight still passes
        ' this check.
        If x > game.Data.MapObj(tmap).MapWidth Or y > game.Data.MapObj(tmap).MapHeight Then Exit Sub
        ' The first pass only counts units with PreDef -1. Units with any other PreDef value get
        ' nothing and do not shrink anyone's share.
        cnt = 0
        For a = 0 To game.Data.MapObj(tmap).HexObj(x, y).UnitCounter
            unr = game.Data.MapObj(tmap).HexObj(x, y).UnitList(a)
            If game.Data.UnitObj(unr).PreDef = -1 Then cnt += 1
        Next
        If cnt > 0 Then
            ' pts / cnt is a Double, so the share is floored. For example, 100 pts over 3 units
            ' gives each unit 33, and 1 point is lost. -100 pts gives each unit -34.
            share = CInt(Math.Floor(pts / cnt))
            For a = 0 To game.Data.MapObj(tmap).HexObj(x, y).UnitCounter
                unr = game.Data.MapObj(tmap).HexObj(x, y).UnitList(a)
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    game.Data.UnitObj(unr).Supply += share
                    ' SupplyIn records the full share, even when the clamp below raises Supply
                    ' back to 0.
                    game.Data.UnitObj(unr).SupplyIn += share
                    ' This clamp can only trigger when pts is negative.
                    If game.Data.UnitObj(unr).Supply < 0 Then game.Data.UnitObj(unr).Supply = 0
                End If
            Next
        Else
            ' The location receives the whole pts only when the hex has no PreDef -1 units. If
            ' such units exist, the location gets nothing.
            loc = game.Data.MapObj(tmap).HexObj(x, y).Location
            If loc > -1 Then
                game.Data.LocObj(loc).supply += pts
                game.Data.LocObj(loc).supplyIn += pts
                If game.Data.LocObj(loc).supply < 0 Then game.Data.LocObj(loc).supply = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exec 355: as ExecGiveSupply, for fuel. A unit takes no more than its maximum fuel reserve.
    ''' </summary>
    Public Sub ExecGiveFuel(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim tmap, a, unr, share, cnt, loc, maxFuel As Integer

        tmap = game.EditObj.EventMap
        If x < 0 Or y < 0 Then Exit Sub
        If x > game.Data.MapObj(tmap).MapWidth Or y > game.Data.MapObj(tmap).MapHeight Then Exit Sub
        cnt = 0
        For a = 0 To game.Data.MapObj(tmap).HexObj(x, y).UnitCounter
            unr = game.Data.MapObj(tmap).HexObj(x, y).UnitList(a)
            If game.Data.UnitObj(unr).PreDef = -1 Then cnt += 1
        Next
        If cnt > 0 Then
            share = CInt(Math.Floor(pts / cnt))
            For a = 0 To game.Data.MapObj(tmap).HexObj(x, y).UnitCounter
                unr = game.Data.MapObj(tmap).HexObj(x, y).UnitList(a)
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    game.Data.UnitObj(unr).Fuel += share
                    ' FuelReceived counts the full share, including any part that the cap below
                    ' trims away.
                    game.Data.UnitObj(unr).FuelReceived += share
                    maxFuel = game.HandyFunctionsObj.UnitMaximumFuelReserve(unr)
                    ' The cap is applied after the share is added. For example, a unit with Fuel
                    ' 80, a maximum of 100 and a share of 50 ends with Fuel 100, but FuelReceived
                    ' still rises by 50.
                    If game.Data.UnitObj(unr).Fuel > maxFuel Then game.Data.UnitObj(unr).Fuel = maxFuel
                    If game.Data.UnitObj(unr).Fuel < 0 Then game.Data.UnitObj(unr).Fuel = 0
                End If
            Next
        Else
            loc = game.Data.MapObj(tmap).HexObj(x, y).Location
            If loc > -1 Then
                ' Unlike unit fuel, a location's fuel has no upper cap; only negative totals are
                ' clamped.
                game.Data.LocObj(loc).fuel += pts
                game.Data.LocObj(loc).fuelIn += pts
                If game.Data.LocObj(loc).fuel < 0 Then game.Data.LocObj(loc).fuel = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' ExecGiveSupplyDisperse for supply and fuel together (air supply card): the units of the turn's
    ''' regime within RuleVar(3) * percentAp / 100 of x,y share supplyPts by supply need and fuelPts by
    ''' fuel room, never beyond either. Returns a line for the card report ("" when nobody was reached).
    ''' </summary>
    Public Function Helper_ExecGiveSupplyDisperse2(ByVal x As Integer, ByVal y As Integer, ByVal supplyPts As Integer, ByVal fuelPts As Integer, ByVal percentAp As Integer, ByVal datastring As String) As String
        Dim tunit, cost, need, fuelNeed, totNeeded, totFuelNeeded, given, totGiven, totFuelGiven As Integer
        Dim tmod, fmod As Single
        Dim tlist As New SimpleList

        ' A percentAp of 0 or below means the full range.
        If percentAp < 1 Then percentAp = 100
        ' The range is RuleVar(3) scaled by percentAp. For example, 100 with percentAp 50 gives
        ' 50. The loop below reads per-hex costs from TempValue(0) after this call.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3) * percentAp / 100), x, y, 0, True, True, True, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
        For tunit = 0 To game.Data.UnitCounter
            ' Only units on map 0 with X > -1 qualify, whatever the event map is.
            If game.Data.UnitObj(tunit).Regime = game.Data.Turn AndAlso game.Data.UnitObj(tunit).PreDef = -1 AndAlso game.Data.UnitObj(tunit).X > -1 AndAlso game.Data.UnitObj(tunit).Map = 0 Then
                cost = game.EditObj.TempValue(0).Value(game.Data.UnitObj(tunit).X, game.Data.UnitObj(tunit).Y)
                ' A cost of 999 or more counts as not reached.
                If cost < 999 Then
                    need = game.HandyFunctionsObj.UnitSupplyNeed(tunit, False, True)
                    If need < 0 Then need = 0
                    fuelNeed = game.HandyFunctionsObj.UnitMaximumFuelReserve(tunit) - game.Data.UnitObj(tunit).Fuel
                    If fuelNeed < 0 Then fuelNeed = 0
                    ' Units that need neither supply nor fuel are left off the list, so they
                    ' neither receive anything nor lower the ratios.
                    If need > 0 Or fuelNeed > 0 Then
                        totNeeded += need
                        totFuelNeeded += fuelNeed
                        ' Weight holds the supply need and Data1 holds the fuel room; the
                        ' distribution loop reads them back.
                        tlist.Add(tunit, need, fuelNeed, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next
        ' A Counter of -1 means no unit was listed.
        If tlist.Counter = -1 Then Return ""
        tmod = 0
        fmod = 0
        ' The ratios stay 0 when nothing is needed, so no points are handed out.
        If totNeeded > 0 Then tmod = supplyPts / totNeeded
        If totFuelNeeded > 0 Then fmod = fuelPts / totFuelNeeded
        ' The cap keeps units at their need. For example, 300 supply over a need of 600 gives 0.5,
        ' so a unit needing 120 gets 60. 900 supply gives 1, and the 300 surplus is unused.
        If tmod > 1 Then tmod = 1
        If fmod > 1 Then fmod = 1
        For tunit = 0 To tlist.Counter
            ' Flooring means the totals given can fall short of supplyPts and fuelPts.
            given = CInt(Math.Floor(tlist.Weight(tunit) * tmod))
            game.Data.UnitObj(tlist.Id(tunit)).Supply += given
            game.Data.UnitObj(tlist.Id(tunit)).SupplyIn += given
            totGiven += given
            given = CInt(Math.Floor(tlist.Data1(tunit) * fmod))
            game.Data.UnitObj(tlist.Id(tunit)).Fuel += given
            game.Data.UnitObj(tlist.Id(tunit)).FuelReceived += given
            totFuelGiven += given
        Next
        ' The count covers every listed unit, including any whose floored grants came to 0.
        Return (tlist.Counter + 1).ToString & " units received " & totGiven.ToString & " supply and " & totFuelGiven.ToString & " fuel."
    End Function

End Class
