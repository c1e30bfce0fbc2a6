' Serves one side's AI turn by scanning the hex map and the unit list: it picks a hex for a new
' location type, finds which unit leads each AI group and attaches group members to it, compares
' regime strength, routes between areas, finds nearby road hexes and spreads tactical scores
' across hexes. Regimes are compared through GetRegime and GetGameDataTurn, which fold a regime
' into its UberRegime, so sub-regimes count as the acting side. GetGroupHQ feeds GetRealGroupHQ,
' and InitUnitHQs uses both, while SetBackTempGroups undoes temporary AIGroup assignments.
' GetCloseFriendlyRoadHex and MakeTScoreMatrix share the ptemp grid as scratch space: the first
' replaces it with a new map-sized grid, the second writes into it without allocating, so it must
' already hold at least the map's size.
Partial Public Class NewAIClass


    ''' <summary>
    ''' Scores every hex by how near it lies to foreign ground, then picks the highest-scoring hex
    ''' among those that regime game.Data.Turn itself owns, that have no location yet and that pass
    ''' the build rules of loctyp. Ties go to the first hex in x-then-y scan order because the
    ''' comparison is strict. Each hex is also flagged in TempValue(0), 1 when it passes and 0
    ''' otherwise. With no passing hex the result has onmap False and x and y of -1.
    ''' </summary>
    Public Function AutoFindLocationForLocType(ByVal loctyp As Integer) As Coordinate
        Dim maxx As Integer
        Dim bestx As Integer = -1
        maxx = -9999
        Dim besty, xc, yc, xn, yn, r, landtp, tlocnr, tp, pp, i As Integer
        Dim placelocation As Boolean
        Dim ptemp(,) As Integer
        Dim t As Coordinate
        ReDim ptemp(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' Layer 0 of the edit TempValue grid is prepared here because the final loop writes a 0 or
        ' 1 into it for every hex.
        game.HandyFunctionsObj.RedimTempValue(0, Nothing)
        ' Seed values: hostile regime 1000, other foreign regime 300, allied regime or unowned sea
        ' 100, own regime or unowned land 0.
        For xc = 0 To game.Data.MapObj(0).MapWidth
            For yc = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(xc, yc).Regime > -1 Then
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(xc, yc).Regime) = True Then
                        ptemp(xc, yc) = 1000
                    ElseIf game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(xc, yc).Regime, False) = True Then
                        If game.Data.Turn = game.Data.MapObj(0).HexObj(xc, yc).Regime Then
                            ptemp(xc, yc) = 0
                        Else
                            ptemp(xc, yc) = 100
                        End If
                    Else
                        ptemp(xc, yc) = 300
                    End If
                ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xc, yc).LandscapeType).IsSea Then
                    ptemp(xc, yc) = 100
                End If
            Next
        Next
        ' Each hex lifts each neighbour to at least half its own value, truncated, in full-map
        ' passes until a pass changes nothing or 999 passes have run. A hostile hex of 1000 thus
        ' leaves 500 beside it, 250 two hexes out, then 125, 62, 31 and so on down to 0, so the
        ' value falls with distance from the nearest foreign hex.
        r = 1
        i = 0
        Do While r = 1 And i < 999
            i = i + 1
            r = 0
            For xc = 0 To game.Data.MapObj(0).MapWidth
                For yc = 0 To game.Data.MapObj(0).MapHeight
                    For tp = 1 To 6
                        t = game.HandyFunctionsObj.HexNeighbour(xc, yc, 0, tp)
                        If t.onmap Then
                            If ptemp(t.x, t.y) < Int(ptemp(xc, yc) / 2) Then
                                ptemp(t.x, t.y) = Int(ptemp(xc, yc) / 2)
                                r = 1
                            End If
                        End If
                    Next tp
                Next yc
            Next xc
        Loop
        For xc = 0 To game.Data.MapObj(0).MapWidth
            For yc = 0 To game.Data.MapObj(0).MapHeight
                ' r is reused as a per-hex pass flag and reset for each hex, so a pass never
                ' carries over to the next hex.
                r = 0
                If game.Data.MapObj(0).HexObj(xc, yc).Regime = game.Data.Turn Then
                    If game.Data.MapObj(0).HexObj(xc, yc).Location = -1 Then
                        ' BuildGround maps the hex's landscape to the index checked against
                        ' BuildgroundType of the location type; a port type also needs a hex next
                        ' to sea.
                        landtp = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xc, yc).LandscapeType).BuildGround
                        'check landscape
                        If game.Data.LocTypeObj(loctyp).BuildgroundType(landtp) _
                    AndAlso (game.HandyFunctionsObj.IsHexNextToSea(xc, yc, 0) Or game.Data.LocTypeObj(loctyp).IsPort = False) Then
                            'check distance
                            placelocation = True
                            ' Every existing location is checked; MinDistance is indexed by that
                            ' location's LocTypeGroup, and -1 sets no limit for that group. One
                            ' location nearer than its group's minimum rejects the hex.
                            For xn = 0 To game.Data.MapObj(0).MapWidth
                                For yn = 0 To game.Data.MapObj(0).MapHeight
                                    tlocnr = game.Data.MapObj(0).HexObj(xn, yn).Location
                                    If tlocnr > -1 Then
                                        tp = game.Data.LocTypeObj(game.Data.LocObj(tlocnr).Type).LocTypeGroup
                                        pp = game.HandyFunctionsObj.Distance(xc, yc, 0, xn, yn, 0, 9999)
                                        If game.Data.LocTypeObj(loctyp).MinDistance(tp) > -1 Then
                                            If game.Data.LocTypeObj(loctyp).MinDistance(tp) > pp Then
                                                placelocation = False
                                            End If
                                        End If
                                    End If
                                Next yn
                            Next xn
                            ' When SlotType is set, the hex's AreaCode in that slot must equal
                            ' SlotValue exactly.
                            If game.Data.LocTypeObj(loctyp).SlotType > -1 Then
                                If game.Data.MapObj(0).HexObj(xc, yc).AreaCode(game.Data.LocTypeObj(loctyp).SlotType) <> game.Data.LocTypeObj(loctyp).SlotValue Then
                                    placelocation = False
                                End If
                            End If
                            If placelocation Then
                                r = 1
                                If ptemp(xc, yc) > maxx Then
                                    maxx = ptemp(xc, yc)
                                    bestx = xc
                                    besty = yc
                                End If
                            End If
                        End If
                    End If
                End If
                If r = 1 Then
                    game.EditObj.TempValue(0).Value(xc, yc) = 1
                Else
                    game.EditObj.TempValue(0).Value(xc, yc) = 0
                End If
            Next
        Next
        t.x = bestx
        t.y = besty
        t.map = 0
        t.onmap = True
        ' bestx stays -1 only when no hex passed; besty was never assigned then, so it is set to
        ' -1 as well.
        If bestx = -1 Then
            t.onmap = False
            t.y = -1
        End If
        Return t
    End Function

    ''' <summary>
    ''' For each AI group, points the group's non-HQ units at the group's leading unit when that
    ''' unit is an HQ, or else at the HQ above that leading unit. Only units of the acting side
    ''' (after UberRegime folding) that are on the map and not PreDef are moved, and each change is
    ''' logged because tlog is fixed True.
    ''' </summary>
    Public Sub InitUnitHQs()
        Dim tlog As Boolean = True
        If tlog Then AddLog("----------------------")
        If tlog Then AddLog("----------------------")
        If tlog Then AddLog("INITUNITHQ")

        Dim unr, grp, grphq, urealhq, uhqpowerinc, uhqpower As Integer
        For grp = 0 To GroupCounter
            grphq = GetGroupHQ(grp)
            urealhq = GetRealGroupHQ(grp)

            'only set above hq at this point
            If grphq > -1 Then
                ' GetGroupHQ can return a unit that is not an HQ, for instance from its last
                ' fallback; such a unit takes no subordinates, so grphq is cleared and the group
                ' takes the else branch.
                If game.Data.UnitObj(grphq).IsHQ = False Then
                    grphq = -1
                End If
            End If


            If grphq > -1 Then
                If game.Data.UnitObj(grphq).IsHQ = True Then
                    For unr = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(unr).PreDef = -1 _
                    And GetRegime(game.Data.UnitObj(unr).Regime) = GetGameDataTurn() _
                    And game.Data.UnitObj(unr).X > -1 _
                    And game.Data.UnitObj(unr).IsHQ = False _
                    And game.Data.UnitObj(unr).AIGroup = grp _
                    And (game.Data.UnitObj(unr).HQ <> grphq Or game.Data.UnitObj(unr).HQ = -1) Then
                            'do not switch hq's within the group if pp are the same, because higher up HQ might be lost

                            uhqpower = game.HandyFunctionsObj.Gethqpow(unr, False)
                            ' A unit moves when its HQ power under grphq would be at least its
                            ' current power and above 0, or when it has no HQ. Example: 30 against
                            ' 30 moves it, 25 against a current 30 keeps it, and a unit with HQ -1
                            ' moves even at 0.
                            uhqpowerinc = game.HandyFunctionsObj.Gethqpowifhqis(unr, grphq, False)
                            If (uhqpowerinc >= uhqpower And uhqpowerinc > 0) Or (game.Data.UnitObj(unr).HQ = -1) Then
                                game.ProcessingObj.SetUnitHq(unr, grphq, False, False)
                                If tlog Then AddLog("Set unit " & game.Data.UnitObj(unr).Name & " to HQ " & game.Data.UnitObj(grphq).Name)
                            End If
                        End If
                    Next
                End If
            Else
                ' With no HQ in the group, units go to urealhq, the HQ of the group's leading
                ' unit; when that is -1 the group's units are left unchanged.
                For unr = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(unr).PreDef = -1 And GetRegime(game.Data.UnitObj(unr).Regime) = GetGameDataTurn() And game.Data.UnitObj(unr).X > -1 And game.Data.UnitObj(unr).IsHQ = False _
            And game.Data.UnitObj(unr).AIGroup = grp _
            And (game.Data.UnitObj(unr).HQ <> urealhq Or game.Data.UnitObj(unr).HQ = -1) Then
                        'if group has no hq, add to a real hq if this is possible, so step back up in chain
                        If urealhq <> -1 Then
                            game.ProcessingObj.SetUnitHq(unr, urealhq, False, False)
                            If tlog Then AddLog("Set unit " & game.Data.UnitObj(unr).Name & " to HQ " & game.Data.UnitObj(urealhq).Name)
                        End If
                    End If
                Next
            End If
        Next grp
    End Sub

    ''' <summary>
    ''' Sums power points for every group with at least one unit directly under hq. Each group is
    ''' counted once through grouphandled, and then all its units whose Regime equals game.Data.Turn
    ''' are added, including ones reporting to another HQ. Example: units 4 and 9 both under hq and
    ''' both in group 2 add group 2's total a single time. Groups above GroupCounter are skipped.
    ''' </summary>
    Public Function GetPowerPointsUnderCommand(ByVal hq As Integer) As Integer
        GetPowerPointsUnderCommand = 0
        Dim u, g, d As Integer
        Dim grouphandled() As Boolean = New Boolean(GroupCounter) {}
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).HQ = hq Then
                g = game.Data.UnitObj(u).AIGroup
                If g <= GroupCounter Then
                    If grouphandled(g) = False Then
                        grouphandled(g) = True
                        For d = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(d).Regime = game.Data.Turn And game.Data.UnitObj(d).AIGroup = g Then
                                GetPowerPointsUnderCommand += game.HandyFunctionsObj.GetPowerPtsAbsolute(d, False, True)
                            End If
                        Next d
                    End If
                End If
            End If
        Next u
    End Function

    ''' <summary>
    ''' Returns the first group index whose GroupHis equals his, or -1; the function name is the
    ''' loop variable, so Exit Function returns the matching index.
    ''' </summary>
    Public Function GetGroup(ByVal his As Integer) As Integer
        For GetGroup = 0 To GroupCounter
            If GroupHis(GetGroup) = his Then Exit Function
        Next
        GetGroup = -1

    End Function

    ''' <summary>
    ''' Resolves the group's leading unit to an HQ: the unit itself if it is an HQ, else its own HQ,
    ''' else -1. Only one level is climbed.
    ''' </summary>
    Public Function GetRealGroupHQ(ByVal grp As Integer) As Integer
        GetRealGroupHQ = GetGroupHQ(grp)
        If GetRealGroupHQ > -1 Then
            If game.Data.UnitObj(GetRealGroupHQ).IsHQ Then Exit Function
            If game.Data.UnitObj(GetRealGroupHQ).IsHQ = False And game.Data.UnitObj(GetRealGroupHQ).HQ > -1 Then
                GetRealGroupHQ = game.Data.UnitObj(GetRealGroupHQ).HQ
            Else
                GetRealGroupHQ = -1
            End If
        End If

    End Function

    ''' <summary>
    ''' Finds a group's leading unit, trying in order: the unit with GroupHis's historical id when
    ''' that id is above 0; the first on-map, non-PreDef unit of the acting side in the group that
    ''' is an HQ; the first such unit whose historical entry has TempAttack or TempDefend above -1;
    ''' then the first such unit at all. Each fallback scans by unit index, so unit order decides
    ''' ties. The unit found by historical id is returned without checking IsHQ, regime or position.
    ''' </summary>
    Public Function GetGroupHQ(ByVal grp As Integer) As Integer
        GetGroupHQ = -1
        Dim unr As Integer

        ' -1 would index GroupHis out of range, so it is answered before the lookup.
        If grp = -1 Then Return -1

        If GroupHis(grp) > 0 Then
            GetGroupHQ = game.HandyFunctionsObj.GetUnitByHistorical(GroupHis(grp))
        End If

        'First try
        If GetGroupHQ = -1 Then
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    If game.Data.UnitObj(unr).X > -1 _
                    And GetRegime(game.Data.UnitObj(unr).Regime) = GetGameDataTurn() _
                    And game.Data.UnitObj(unr).IsHQ Then
                        If game.Data.UnitObj(unr).AIGroup = grp Then
                            Return unr
                        End If
                    End If
                End If
            Next
        End If

        'Second try
        If GetGroupHQ = -1 Then
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    If game.Data.UnitObj(unr).X > -1 _
                    And GetRegime(game.Data.UnitObj(unr).Regime) = GetGameDataTurn() Then
                        If (game.Data.UnitObj(unr).Historical > -1) Then
                            If (game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).TempAttack > -1) _
                    Or (game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).TempDefend > -1) Then
                                If game.Data.UnitObj(unr).AIGroup = grp Then
                                    Return unr
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        If GetGroupHQ = -1 Then
            'third try, without restriction on having hq
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    If game.Data.UnitObj(unr).X > -1 _
                    And GetRegime(game.Data.UnitObj(unr).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(unr).AIGroup = grp Then
                            Return unr
                        End If
                    End If
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Counts a group's units with the same filter as GetGroupHQ's fallbacks: not PreDef, on the
    ''' map and belonging to the acting side after UberRegime folding.
    ''' </summary>
    Public Function GetGroupUnits(ByVal grp As Integer) As Integer
        Dim unr As Integer
        GetGroupUnits = 0
        If grp = -1 Then Return 0

        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 Then
                If game.Data.UnitObj(unr).X > -1 _
                And GetRegime(game.Data.UnitObj(unr).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(unr).AIGroup = grp Then
                        GetGroupUnits = GetGroupUnits + 1
                    End If
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Rates each regime's on-map forces and returns the regime with the highest total, with the
    ''' acting side's total scaled by a seeded random factor. When the acting side wins, it also
    ''' sets ATTACKERRATIO to its power over the summed power of hostile regimes, floored at 1.
    ''' </summary>
    Public Function GetLargestArmy() As Integer
        Dim largest, u, r, totalenemy As Integer
        Dim HighestPower(game.Data.RegimeCounter) As Integer
        ' The seed comes from map size, the folded turn regime and the length of the game name, so
        ' the same game on the same turn yields the same factor. Next(0, 1000) gives 0 to 999, so
        ' randomfrac runs from 0.8 to 0.8 + 999/2500 = 1.1996.
        Dim d1 As New System.Random(game.Data.MapWidth * game.Data.MapHeight * GetGameDataTurn() * Len(game.Data.Name))
        Dim randomfrac As Single = 0.8 + CSng(d1.Next(0, 1000) / 2500)
        For u = 0 To game.Data.UnitCounter
            If GetRegime(game.Data.UnitObj(u).Regime) > -1 _
        And game.Data.UnitObj(u).PreDef = -1 _
        And game.Data.UnitObj(u).X > -1 Then
                ' Power is weighted by morale and experience relative to 50, a quarter by morale
                ' and three quarters by experience. Example: 100 points at morale 40 and
                ' experience 60 add CInt(100*0.8*0.25) = 20 plus CInt(100*1.2*0.75) = 90, so 110.
                ' Totals are booked under the folded regime, so sub-regimes add into their
                ' UberRegime's slot.
                HighestPower(GetRegime(game.Data.UnitObj(u).Regime)) += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) * (game.HandyFunctionsObj.GetAverageMor(u) / 50) * 0.25)
                HighestPower(GetRegime(game.Data.UnitObj(u).Regime)) += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) * (game.HandyFunctionsObj.GetAverageXp(u) / 50) * 0.75)
            End If
        Next
        totalenemy = 0
        largest = -1
        For r = 0 To game.Data.RegimeCounter
            If GetRegime(r) = GetGameDataTurn() Then
                ' Scaling comes before the comparison for the same r, so the acting side competes
                ' with its scaled total; storing into the Integer array rounds it.
                HighestPower(r) = CSng(HighestPower(r) * randomfrac)
            End If
            ' largest starts at -1, so regime 0 wins when every total is 0; a later regime must be
            ' strictly larger to replace an earlier one.
            If HighestPower(r) > largest Then
                largest = HighestPower(r)
                GetLargestArmy = r
            End If
            If GetRegime(r) <> GetGameDataTurn() Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, r) Then
                    totalenemy += HighestPower(r)
                End If
            End If
        Next
        ' Example: own 1200 against hostile totals of 500 and 700 gives 1200/1200 = 1, and against
        ' a single hostile 800 gives 1.5. When another regime is largest, ATTACKERRATIO keeps its
        ' previous value.
        If GetRegime(GetLargestArmy) = GetGameDataTurn() Then
            ATTACKERRATIO = CSng(HighestPower(GetGameDataTurn()) / totalenemy)
            If ATTACKERRATIO < 1 Then
                ATTACKERRATIO = 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Same rating and ATTACKERRATIO step as GetLargestArmy, but a unit counts only when
    ''' IsHostileNotSelf holds between the turn regime and the unit's Regime, so totals come only
    ''' from units passing that test.
    ''' </summary>
    Public Function GetLargestEnemy() As Integer
        Dim largest, u, r, totalenemy As Integer
        Dim HighestPower(game.Data.RegimeCounter) As Integer
        Dim d1 As New System.Random(game.Data.MapWidth * game.Data.MapHeight * GetGameDataTurn() * Len(game.Data.Name))
        Dim randomfrac As Single = 0.8 + CSng(d1.Next(0, 1000) / 2500)
        For u = 0 To game.Data.UnitCounter
            If GetRegime(game.Data.UnitObj(u).Regime) > -1 _
        And game.Data.UnitObj(u).PreDef = -1 _
        And game.Data.UnitObj(u).X > -1 Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.UnitObj(u).Regime) Then
                    HighestPower(GetRegime(game.Data.UnitObj(u).Regime)) += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) * (game.HandyFunctionsObj.GetAverageMor(u) / 50) * 0.25)
                    HighestPower(GetRegime(game.Data.UnitObj(u).Regime)) += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) * (game.HandyFunctionsObj.GetAverageXp(u) / 50) * 0.75)
                End If
            End If
        Next
        totalenemy = 0
        largest = -1
        For r = 0 To game.Data.RegimeCounter
            If GetRegime(r) = GetGameDataTurn() Then
                HighestPower(r) = CSng(HighestPower(r) * randomfrac)
            End If
            If HighestPower(r) > largest Then
                largest = HighestPower(r)
                GetLargestEnemy = r
            End If
            If GetRegime(r) <> GetGameDataTurn() Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, r) Then
                    totalenemy += HighestPower(r)
                End If
            End If
        Next
        If GetRegime(GetLargestEnemy) = GetGameDataTurn() Then
            ATTACKERRATIO = CSng(HighestPower(GetGameDataTurn()) / totalenemy)
            If ATTACKERRATIO < 1 Then
                ATTACKERRATIO = 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns lent units to their home group: each unit with TempGroup above -1 gets AIGroup set
    ''' back to TempGroup and TempGroup reset to -1, so a second call changes nothing. The log line
    ''' is written first, so it names the temporary group before the home group.
    ''' </summary>
    Public Sub SetBackTempGroups(ByVal tlog As Boolean)
        If tlog Then AddLog("SET BACK TEMP GROUPS")
        If tlog Then AddLog("")
        Dim unr As Integer
        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).TempGroup > -1 Then
                If tlog Then AddLog(game.Data.UnitObj(unr).Name & " from tempgroup " & GroupName(game.Data.UnitObj(unr).AIGroup) & " back to group: " & GroupName(game.Data.UnitObj(unr).TempGroup))
                game.Data.UnitObj(unr).AIGroup = game.Data.UnitObj(unr).TempGroup
                game.Data.UnitObj(unr).TempGroup = -1
            End If
        Next
    End Sub

    Public Function CanBeStrategiclyTransferred(ByVal unr As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Collects HQ units of exactly regnr, without UberRegime folding, with SupplyIn and AirCap
    ''' above 0, weighted by AirCap, and returns the Id at the last position after SimpleList.Sort,
    ''' or -1 when none qualify.
    ''' </summary>
    Public Function GetBestCapHQ(ByVal regnr As Integer) As Integer
        Dim ulist As SimpleList
        Dim u As Integer
        ulist = New SimpleList
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr _
        And game.Data.UnitObj(u).SupplyIn > 0 _
        And game.Data.UnitObj(u).AirCap > 0 Then
                If game.Data.UnitObj(u).IsHQ Then
                    ulist.Add(u, game.Data.UnitObj(u).AirCap, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        Next
        ulist.Sort()
        If ulist.Counter >= 0 Then
            GetBestCapHQ = ulist.Id(ulist.Counter)
        Else
            GetBestCapHQ = -1
        End If
    End Function

    ''' <summary>
    ''' Finds a route between areas by relaxing costs outward from too over areas joined by
    ''' AreaNarrowBorder, then follows predecessor links from from. g holds each area's cost (0
    ''' means not reached, too starts at 1) and h the neighbour one step nearer to too. Entering an
    ''' area costs 1, plus 0 when its center hex is allied or own, 1 when hostile and 99 otherwise.
    ''' </summary>
    Public Function GetAreaToAreaPath(ByVal from As Integer, ByVal too As Integer) As SimpleList
        Dim rtt, i, path, e, g(), h(), counter As Integer
        Dim f As SimpleList
        ReDim g(AreaCount)
        ReDim h(AreaCount)
        rtt = 0
        g(too) = 1
        e = 1
        ' Pass rtt expands only areas whose cost equals rtt. Any improvement sets e to 1, and each
        ' pass subtracts 1 first, so the loop ends after two passes in a row without improvement.
        ' New costs always exceed rtt, so an improved area is expanded in a later pass.
        Do While e >= 0
            rtt = rtt + 1
            e = e - 1
            For i = 1 To AreaCount
                If g(i) = rtt Then
                    For path = 1 To AreaCount
                        If AreaNarrowBorder(i, path) > 0 Then
                            'path found
                            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(0).HexObj(AreaCenter(path).x, AreaCenter(path).y).Regime, game.Data.Turn, False) Then
                                counter = 0
                            ElseIf game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(AreaCenter(path).x, AreaCenter(path).y).Regime, game.Data.Turn) Then
                                counter = 1
                            Else
                                counter = 99
                            End If
                            ' Example: expanding too (cost 1) in pass 1, an own neighbour gets
                            ' 1+1+0 = 2 and a hostile one 1+1+1 = 3; a neighbour already at 5 is
                            ' lowered to 2 and its h redirected.
                            If g(path) = 0 Or g(path) > rtt + 1 + counter Then

                                'found a shorter path to the target
                                g(path) = rtt + 1 + counter
                                h(path) = i
                                e = 1
                            End If
                        End If
                    Next path
                End If
            Next i
        Loop
        ' Area numbers start at 1, so an h of 0 marks too and ends the walk. Nothing is added
        ' while rtt is 1: for a chain from, a, b, too the list gets b and then too. When from
        ' equals too or was never reached, the list is empty.
        f = New SimpleList
        If g(from) > 0 Then
            rtt = 0
            e = 1
            Do While e = 1
                rtt = rtt + 1
                e = 0
                If h(from) > 0 Then
                    'continue if shorter way goes to other hex
                    If rtt > 1 Then f.Add(h(from), 1, 0, 0, 0, 0, 0, True, False)
                    e = 1
                    from = h(from)
                End If
                If from = 0 Then e = 0
            Loop
        End If
        GetAreaToAreaPath = f
    End Function

    ''' <summary>
    ''' VB's Str puts a leading space before non-negative numbers, so area 5 centred at (3,7) gives
    ''' ' 5) Hexname( 3, 7)'. -1 gives "-1" and numbers above AreaCount give "OLD".
    ''' </summary>
    Public Function GetAreaName(ByVal nr As Integer, Optional ByVal withnumber As Boolean = True) As String
        If nr = -1 Then Return "-1"
        If nr > AreaCount Then Return "OLD"
        If withnumber Then
            Return Str(nr) & ") " & game.HandyFunctionsObj.GetHexName(AreaCenter(nr).x, AreaCenter(nr).y, 0, False) & "(" & Str(AreaCenter(nr).x) & "," & Str(AreaCenter(nr).y) & ")"
        Else
            Return game.HandyFunctionsObj.GetHexName(AreaCenter(nr).x, AreaCenter(nr).y, 0, False)
        End If
    End Function

    ''' <summary>
    ''' Searches outward from (x,y) for a hex with a road whose SupplyMatrixReal is below 9999 and
    ''' returns the candidate with the best weight. Without unitslot the weight is
    ''' STRATEGY_MINIMUMEPATURN minus distance, so the nearest such hex wins; with unitslot the
    ''' weight favours hexes on that unit's route near its marker. Returns onmap False when nothing
    ''' qualifies or the marker is off the map.
    ''' </summary>
    Public Function GetCloseFriendlyRoadHex(ByVal x As Integer, ByVal y As Integer, ByVal maxdistance As Integer, Optional ByVal unitslot As Integer = -1) As Coordinate
        Dim xc, yc, tp, startpower, check, unr, maxap As Integer
        ptemp = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        ptemp2 = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        Dim clist As SimpleList = New SimpleList
        Dim tc2 As Coordinate
        Dim road, i, j As Integer
        ptemp(x, y) = 1
        i = 0
        check = 1
        Dim tcr As sCoordinate

        ' Traces the route back from the marker to the unit through MoveMatrixCameFrom, labelling
        ' hexes 999, 998 and so on, so route hexes nearer the marker weigh more; the unit's own
        ' hex and hexes off the route keep 0. The walk also stops at an off-map came-from step.
        If unitslot > -1 Then
            'get coordinate to hex most close to the target (maxap), which still is part of his route
            tc2 = MarkerHasCoord(unitslot)
            If tc2.onmap = False Then
                Return tc2
            End If
            unr = MoveMatrixUnit(unitslot)
            maxap = 1000
            Do While tc2.x <> game.Data.UnitObj(unr).X Or tc2.y <> game.Data.UnitObj(unr).Y
                maxap -= 1
                ptemp2(tc2.x, tc2.y) = maxap
                tcr = MoveMatrixCameFrom(unitslot, tc2.x, tc2.y)
                tc2.x = tcr.x
                tc2.y = tcr.y
                tc2.onmap = tcr.onmap
                If tc2.onmap = False Then Exit Do
            Loop
        End If


        'mark original
        For road = 0 To 5
            ' The start hex becomes a candidate once for each direction whose RoadType is 0, so it
            ' may be listed several times with the same weight and coordinates.
            If SupplyMatrixReal(x, y) < 9999 Then
                If game.Data.MapObj(0).HexObj(x, y).RoadType(road) = 0 Then
                    j += 1
                    If unitslot = -1 Then
                        clist.Add(j, STRATEGY_MINIMUMEPATURN, x, y, 0, 0, 0, True, False)
                    Else
                        clist.Add(j, ptemp2(x, y), x, y, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next road

        ' ptemp holds distance plus 1, the start hex being 1. Pass i expands hexes at distance i-1
        ' and labels their unvisited neighbours i+1. The check runs before i is raised, so with
        ' maxdistance 2 the passes are i = 1, 2 and 3 and hexes up to 3 away are weighed
        ' STRATEGY_MINIMUMEPATURN minus their distance.
        Do While check = 1 And i <= maxdistance
            i += 1
            check = 0
            For xc = 0 To game.Data.MapObj(0).MapWidth
                For yc = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(xc, yc) = i Then

                        For tp = 1 To 6
                            tc2 = game.HandyFunctionsObj.HexNeighbour(xc, yc, 0, tp)
                            If tc2.onmap = True And ptemp(tc2.x, tc2.y) = 0 Then
                                startpower = 0
                                If unitslot = -1 Then
                                    startpower = 1
                                Else
                                    ' With a unit slot, a hex is entered only when its MoveMatrix
                                    ' value is within GetLowestAp of that unit.
                                    If MoveMatrix(unitslot, tc2.x, tc2.y) <= game.HandyFunctionsObj.GetLowestAp(MoveMatrixUnit(unitslot), False) Then startpower = 1
                                End If
                                If startpower = 1 Then
                                    ptemp(tc2.x, tc2.y) = i + 1
                                    check = 1

                                    If SupplyMatrixReal(tc2.x, tc2.y) < 9999 Then
                                        'check for roads
                                        For road = 0 To 5
                                            If game.Data.MapObj(0).HexObj(tc2.x, tc2.y).RoadType(road) = 0 Then
                                                j += 1
                                                If unitslot = -1 Then
                                                    clist.Add(j, STRATEGY_MINIMUMEPATURN - i, tc2.x, tc2.y, 0, 0, 0, True, False)
                                                Else
                                                    clist.Add(j, ptemp2(tc2.x, tc2.y), tc2.x, tc2.y, 0, 0, 0, True, False)
                                                End If

                                            End If

                                        Next road

                                    End If
                                End If
                            End If
                        Next tp
                    End If
                Next
            Next
        Loop
        ' Without candidates tc2 still holds the last neighbour examined, so only onmap is
        ' meaningful in the result.
        If clist.Counter = -1 Then
            tc2.onmap = False
            Return tc2
        End If
        ' Data1 and Data2 of the last entry after sorting hold the chosen hex's coordinates.
        clist.Sort()
        tc2.x = clist.Data1(clist.Counter)
        tc2.y = clist.Data2(clist.Counter)
        tc2.onmap = True
        Return tc2
    End Function

    ''' <summary>
    ''' Returns the turn regime's UberRegime when it has one, else the turn regime; only one level
    ''' is followed.
    ''' </summary>
    Public Function GetGameDataTurn() As Integer
        If game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 Then
            Return game.Data.RegimeObj(game.Data.Turn).UberRegime
        Else
            Return game.Data.Turn
        End If
    End Function

    ''' <summary>
    ''' Folds a regime into its UberRegime the same way and passes -1 through, so owner checks
    ''' against GetGameDataTurn treat a sub-regime as the acting side. Example: regime 3 with
    ''' UberRegime 1 gives 1.
    ''' </summary>
    Public Function GetRegime(ByVal nr As Integer) As Integer
        If nr = -1 Then
            Return -1
        ElseIf game.Data.RegimeObj(nr).UberRegime > -1 Then
            Return game.Data.RegimeObj(nr).UberRegime
        Else
            Return nr
        End If
    End Function


    ''' <summary>
    ''' Fills TscoreMatrix and TscoreCounterMatrix from GetTScore2, with its counter flag off and
    ''' on, then lets high scores spill onto lower neighbours in each grid. Spreading runs in waves
    ''' labelled in ptemp: wave 0 is every hex, and a hex raised in wave k is labelled k+1 and
    ''' spreads again in the next wave. ptemp is written but not allocated here.
    ''' </summary>
    Public Sub MakeTScoreMatrix()
        Dim xc, yc, tp, counter, neworders, tscore, tscore2 As Integer
        Dim t3 As Coordinate
        TscoreMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        TscoreCounterMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        For xc = 0 To game.Data.MapObj(0).MapWidth
            For yc = 0 To game.Data.MapObj(0).MapHeight
                TscoreMatrix(xc, yc) = GetTScore2(xc, yc, False, False)
                TscoreCounterMatrix(xc, yc) = GetTScore2(xc, yc, True, False)
                ptemp(xc, yc) = 0
            Next
        Next
        neworders = 1
        counter = -1
        'first assign impact of higher tscore hexes on lower tscores
        Do While neworders = 1
            neworders = 0
            counter += 1
            For xc = 0 To game.Data.MapObj(0).MapWidth
                For yc = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(xc, yc) = counter Then
                        ' Half the score, through CInt which rounds halves to even (5 gives 2, 7
                        ' gives 4), is pushed to each neighbour holding less, but only while that
                        ' half exceeds ROLEARMOUR. Example: a hex of 40 lifts lower neighbours to
                        ' 20, they lift theirs to 10, and so on until the half no longer exceeds
                        ' ROLEARMOUR.
                        tscore = CInt(0.5 * TscoreCounterMatrix(xc, yc))
                        If tscore > ROLEARMOUR Then
                            'higher tscore existing at this hex
                            For tp = 1 To 6
                                t3 = game.HandyFunctionsObj.HexNeighbour(xc, yc, 0, tp)
                                If t3.onmap Then
                                    If tscore > TscoreCounterMatrix(t3.x, t3.y) Then
                                        'higher tscore transfered
                                        TscoreCounterMatrix(t3.x, t3.y) = tscore
                                        ptemp(t3.x, t3.y) = counter + 1
                                        neworders = 1
                                    End If
                                End If
                            Next tp
                        End If
                    End If
                Next yc
            Next xc
        Loop
        ' ptemp is cleared so the second grid's waves start again from wave 0 over every hex.
        For xc = 0 To game.Data.MapObj(0).MapWidth
            For yc = 0 To game.Data.MapObj(0).MapHeight
                ptemp(xc, yc) = 0
            Next
        Next

        neworders = 1
        counter = -1
        Do While neworders = 1
            neworders = 0
            counter += 1
            For xc = 0 To game.Data.MapObj(0).MapWidth
                For yc = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(xc, yc) = counter Then
                        ' Same spreading for TscoreMatrix; the two grids are spread independently.
                        tscore2 = CInt(0.5 * TscoreMatrix(xc, yc))
                        If tscore2 > ROLEARMOUR Then
                            'higher tscore existing at this hex
                            For tp = 1 To 6
                                t3 = game.HandyFunctionsObj.HexNeighbour(xc, yc, 0, tp)
                                If t3.onmap Then
                                    If tscore2 > TscoreMatrix(t3.x, t3.y) Then
                                        'higher tscore transfered
                                        TscoreMatrix(t3.x, t3.y) = tscore2
                                        ptemp(t3.x, t3.y) = counter + 1
                                        neworders = 1
                                    End If
                                End If
                            Next tp
                        End If
                    End If
                Next yc
            Next xc
        Loop
    End Sub

    ''' <summary>
    ''' Draws one group among those with GroupType 5 or below by counting them, drawing a position
    ''' from 1 to that count with Rnd and returning the group at that position. Example: qualifying
    ''' groups 1, 4 and 6 with a draw of 2 return 4.
    ''' </summary>
    Public Function GetRandomCorpsGroup() As Integer
        Dim r, r2, corps As Integer
        corps = 0
        For r = 0 To GroupCounter
            If GroupType(r) <= 5 Then
                corps += 1
            End If
        Next
        r2 = CInt(Int(Rnd() * corps))
        r2 += 1
        If r2 > corps Then
            r2 = corps
        End If
        corps = 0
        For r = 0 To GroupCounter
            If GroupType(r) <= 5 Then
                corps += 1
            End If
            If corps = r2 Then Return r
        Next
        Return -1

    End Function

    ''' <summary>
    ''' Chooses, among groups with GroupType 5 or below under the same command as forgroup, the one
    ''' whose target scores highest, and falls back to forgroup when none scores. The command level
    ''' is found by climbing from forgroup's TempGroupHQ while each HQ's historical Type is below 7,
    ''' at most three steps; Type 8 returns -1 at once. If forgroup has no HQ, or its HQ has Type
    ''' below 7 but no superior, temphq is -1 and every such group qualifies.
    ''' </summary>
    Public Function GetHighestFuzzyVPGroup(ByVal forgroup As Integer) As Integer
        Dim ret, fvp, fvp2, grp, temphq, realhq, target As Integer
        ret = -1
        realhq = TempGroupHQ(forgroup)
        temphq = realhq
        If realhq > -1 Then
            If game.Data.UnitObj(temphq).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(temphq).Historical).Type = 8 Then
                    Return -1
                ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(temphq).Historical).Type < 7 Then
                    temphq = game.Data.UnitObj(realhq).HQ
                    If temphq > -1 Then
                        If game.Data.UnitObj(temphq).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(temphq).Historical).Type < 7 Then
                                If game.Data.UnitObj(temphq).HQ > -1 Then
                                    temphq = game.Data.UnitObj(temphq).HQ
                                    If temphq > -1 Then
                                        If game.Data.UnitObj(temphq).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(temphq).Historical).Type < 7 Then
                                                If game.Data.UnitObj(temphq).HQ > -1 Then
                                                    temphq = game.Data.UnitObj(temphq).HQ
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            temphq = -1
        End If
        ' fvp2 starts at 0 and must be beaten strictly, so a group scoring 0 is never chosen.
        fvp2 = 0
        For grp = 0 To GroupCounter
            If GroupType(grp) <= 5 Then
                realhq = TempGroupHQ(grp)
                ' A group qualifies when its HQ passes IsUnitInHQChain against temphq, or temphq
                ' is -1, or temphq is that HQ's direct superior.
                If realhq > -1 AndAlso (game.HandyFunctionsObj.IsUnitInHQChain(realhq, temphq) _
            Or (temphq = -1 Or temphq = game.Data.UnitObj(realhq).HQ)) Then
                    If Attacker Then
                        target = TempGroupTarget(grp)
                    Else
                        target = CorpsLoc(grp)
                    End If
                    ' Attackers score TempGroupTarget and defenders CorpsLoc; the owner of the
                    ' target area's center hex decides which formula applies.
                    If target > -1 Then
                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(target).x, AreaCenter(target).y).Regime) <> GetGameDataTurn() Then
                            ' Foreign target: (1 + CInt(Sqrt(AreaFuzzyVP))) * CInt(AreaStrength /
                            ' 10), then times Sqrt(CorpsStrength). Example: FuzzyVP 16,
                            ' AreaStrength 50 and CorpsStrength 25 give (1+4)*5 = 25, then 25*5 =
                            ' 125.
                            fvp = (1 + CInt(Math.Sqrt(AreaFuzzyVP(target)))) * CInt(AreaStrength(target) / 10)
                            fvp = CInt(fvp * Math.Sqrt(CorpsStrength(grp)))
                            If fvp > fvp2 Then
                                ret = grp
                                fvp2 = fvp
                            End If
                        ElseIf Attacker = False Then
                            ' Own target, defenders only: (1 + CInt(Sqrt(AreaFuzzyVP))) *
                            ' CorpsStrength, so FuzzyVP 16 and strength 25 also give 125;
                            ' attackers skip their own areas.
                            fvp = (1 + CInt(Math.Sqrt(AreaFuzzyVP(target)))) * CorpsStrength(grp)
                            If fvp > fvp2 Then
                                ret = grp
                                fvp2 = fvp
                            End If
                        End If
                    End If
                End If
            End If
        Next
        If ret = -1 Then
            ret = forgroup
        End If
        Return ret
    End Function


End Class
