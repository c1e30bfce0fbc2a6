Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Shared helpers every part of the game calls through game.HandyFunctionsObj: the hex grid,
''' distances and move predictions, unit and regime tests, messages, files and the temporary map
''' matrices of EditObj. The members whose names start with G are in HandyFunctionsClass.2.vb.
''' </summary>
''' <remarks>
''' Hex grid: columns of hexes with flat tops, where even columns sit half a hex higher than odd
''' ones. Directions run clockwise from north: 1 N, 2 NE, 3 SE, 4 S, 5 SW, 6 NW (as side indexes
''' 0 to 5 in RoadType, RiverType and Bridge). The opposite of side d is d + 3 (wrapped).
''' On an even column x the neighbours are N (x, y-1), NE (x+1, y-1), SE (x+1, y), S (x, y+1),
''' SW (x-1, y), NW (x-1, y-1); on an odd column N (x, y-1), NE (x+1, y), SE (x+1, y+1),
''' S (x, y+1), SW (x-1, y+1), NW (x-1, y). With MapLoop, x wraps around; y never does.
''' </remarks>
Partial Public Class HandyFunctionsClass
    Public game As GameClass

    ' Interception fire already taken this turn, per intercepting unit (Id = unit index, Weight =
    ' points of fire used). Cleared by ResetInterceptFireCache.
    Public InterceptFireCache As SimpleList

    ' True while MakeFuzzyOwner has the hex owners replaced by the fuzzy owners (the real ones are
    ' kept in HexClass.TempOwner until it is switched off again).
    Public FuzzyOwnerOn As Boolean

    Public Sub New(ByRef tgame As GameClass)
        game = tgame
        InterceptFireCache = New SimpleList
    End Sub

    '----------------------------------------------------------------------------------------------
    ' Hex grid
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' The hex next to (x, y) in direction dir (1 N, 2 NE, 3 SE, 4 S, 5 SW, 6 NW). onmap is False
    ''' when that hex lies off the map (x wraps around on a looping map); x and y are then 0, a hex
    ''' of the map, as callers test "onmap = True And matrix(c.x, c.y)" without short-circuit.
    ''' </summary>
    Public Function HexNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dir As Integer) As Coordinate
        Dim tcoord As New Coordinate
        Dim nx, ny As Integer
        Dim oddColumn As Boolean

        nx = x
        ny = y
        ' Mod of a negative number is negative in Visual Basic, so the parity test adds 2 first.
        oddColumn = ((x + 2) Mod 2 = 1)
        Select Case dir
            Case 1
                ny = y - 1
            Case 2
                nx = x + 1
                If oddColumn Then ny = y Else ny = y - 1
            Case 3
                nx = x + 1
                If oddColumn Then ny = y + 1 Else ny = y
            Case 4
                ny = y + 1
            Case 5
                nx = x - 1
                If oddColumn Then ny = y + 1 Else ny = y
            Case 6
                nx = x - 1
                If oddColumn Then ny = y Else ny = y - 1
        End Select
        tcoord.map = map
        tcoord.onmap = False
        If map < 0 Or map > game.Data.MapCounter Or dir < 1 Or dir > 6 Then Return tcoord
        If game.Data.MapObj(map).MapLoop Then
            If nx < 0 Then nx = nx + game.Data.MapObj(map).MapWidth + 1
            If nx > game.Data.MapObj(map).MapWidth Then nx = nx - (game.Data.MapObj(map).MapWidth + 1)
        End If
        If nx >= 0 And ny >= 0 And nx <= game.Data.MapObj(map).MapWidth And ny <= game.Data.MapObj(map).MapHeight Then
            tcoord.x = nx
            tcoord.y = ny
            tcoord.onmap = True
        End If
        Return tcoord
    End Function

    ''' <summary>
    ''' The neighbour of (x, y) in direction dir (1 to 6) on the same map; used by the editor fills
    ''' and the per-map loops.
    ''' </summary>
    Public Function HexNeighbourSameMap(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dir As Integer) As Coordinate
        Return HexNeighbour(x, y, map, dir)
    End Function

    ''' <summary>
    ''' The side (1 to 6) of hex 1 that faces hex 2, or -1 when the two hexes are not neighbours.
    ''' </summary>
    Public Function HexFacing(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim dir As Integer
        Dim tcoord As Coordinate

        If map1 <> map2 Then Return -1
        For dir = 1 To 6
            tcoord = HexNeighbour(x1, y1, map1, dir)
            If tcoord.onmap Then
                If tcoord.x = x2 And tcoord.y = y2 Then Return dir
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Hex distance in steps from (x1, y1) to (x2, y2), measured on the first hex's map (x wraps
    ''' on a looping map). maxDistance only bounds the search callers make; the exact distance is
    ''' returned, so a hex farther away always compares as beyond it.
    ''' </summary>
    Public Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, Optional ByVal map2 As Integer = 0, Optional ByVal maxDistance As Integer = 9999) As Integer
        Dim dist, best, shift, tx2, r1, r2, dq, dr As Integer

        If map1 < 0 Or map1 > game.Data.MapCounter Then map1 = 0
        best = -1
        ' Columns become cube coordinates, odd columns lying half a hex lower:
        ' r = y - (x - (x Mod 2)) / 2. On a looping map the second hex is also tried one map width
        ' to the left and to the right.
        For shift = -1 To 1
            If shift = 0 Or game.Data.MapObj(map1).MapLoop Then
                tx2 = x2 + shift * (game.Data.MapObj(map1).MapWidth + 1)
                r1 = y1 - CInt((x1 - ((x1 + 2000000) Mod 2)) / 2)
                r2 = y2 - CInt((tx2 - ((tx2 + 2000000) Mod 2)) / 2)
                dq = tx2 - x1
                dr = r2 - r1
                dist = Math.Max(Math.Abs(dq), Math.Max(Math.Abs(dr), Math.Abs(dq + dr)))
                If best = -1 Or dist < best Then best = dist
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' River edges around the side dir (0 to 5) of hex (x, y) on map 0, returned as a hex and one
    ''' of its sides (z, 0 to 5) or as a hex. The side has two corners: corner A toward side
    ''' dir - 1 and corner B toward side dir + 1. mode 0: the same side seen from the hex across
    ''' it. At corner A: 1 the side between this hex and the third hex there, 4 the side between
    ''' the hex across and that third hex, 5 the third hex itself, 11 and 14 the hexes at the far
    ''' ends of sides 1 and 4. At corner B: 2, 3, 6, 12 and 13 alike. onmap is False when a hex
    ''' needed is off the map.
    ''' </summary>
    Public Function HexNeighbourRiver(ByVal x As Integer, ByVal y As Integer, ByVal dir As Integer, ByVal mode As Integer) As CoordinateZ
        Dim result As New CoordinateZ
        Dim across, third As Coordinate
        Dim od As Integer

        result.onmap = False
        across = HexNeighbour(x, y, 0, ((dir + 12) Mod 6) + 1)
        If across.onmap = False Then Return result
        od = ((dir + 3 + 12) Mod 6)
        Select Case mode
            Case 0
                result.x = across.x
                result.y = across.y
                result.z = od
                result.onmap = True
            Case 1, 2
                If mode = 1 Then result.z = ((dir - 1 + 12) Mod 6) Else result.z = ((dir + 1 + 12) Mod 6)
                third = HexNeighbour(x, y, 0, result.z + 1)
                result.x = x
                result.y = y
                result.onmap = third.onmap
            Case 3, 4
                If mode = 4 Then result.z = ((od + 1 + 12) Mod 6) Else result.z = ((od - 1 + 12) Mod 6)
                third = HexNeighbour(across.x, across.y, 0, result.z + 1)
                result.x = across.x
                result.y = across.y
                result.onmap = third.onmap
            Case 5, 6, 11, 12, 13, 14
                If mode = 5 Then third = HexNeighbour(x, y, 0, ((dir - 1 + 12) Mod 6) + 1)
                If mode = 6 Then third = HexNeighbour(x, y, 0, ((dir + 1 + 12) Mod 6) + 1)
                If mode = 11 Then third = HexNeighbour(x, y, 0, ((dir - 2 + 12) Mod 6) + 1)
                If mode = 12 Then third = HexNeighbour(x, y, 0, ((dir + 2 + 12) Mod 6) + 1)
                If mode = 13 Then third = HexNeighbour(across.x, across.y, 0, ((od - 2 + 12) Mod 6) + 1)
                If mode = 14 Then third = HexNeighbour(across.x, across.y, 0, ((od + 2 + 12) Mod 6) + 1)
                result.x = third.x
                result.y = third.y
                result.z = -1
                result.onmap = third.onmap
        End Select
        Return result
    End Function

    '----------------------------------------------------------------------------------------------
    ' Hex tests
    '----------------------------------------------------------------------------------------------

    Public Function IsHexSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Return game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea
    End Function

    ''' <summary>
    ''' True when the first or second location on the hex is of a port type.
    ''' </summary>
    Public Function IsHexPort(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Type).IsPort Then Return True
        End If
        If game.Data.MapObj(map).HexObj(x, y).Location2 > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location2).Type).IsPort Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the first or second location on the hex is of an airfield type.
    ''' </summary>
    Public Function IsHexAirfield(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Type).IsAirfield Then Return True
        End If
        If game.Data.MapObj(map).HexObj(x, y).Location2 > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location2).Type).IsAirfield Then Return True
        End If
        Return False
    End Function

    Public Function IsHexHarbourOrSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        If IsHexSea(x, y, map) Then Return True
        Return IsHexPort(x, y, map)
    End Function

    ''' <summary>
    ''' True when at least one neighbour on the map is a sea hex.
    ''' </summary>
    Public Function IsHexNextToSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim dir As Integer
        Dim tcoord As Coordinate

        For dir = 1 To 6
            tcoord = HexNeighbour(x, y, map, dir)
            If tcoord.onmap Then
                If IsHexSea(tcoord.x, tcoord.y, map) Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when map 0 hex (x, y) belongs to area nr, that is its area code in the area's slot is
    ''' the area's code.
    ''' </summary>
    Public Function IsHexArea(ByVal x As Integer, ByVal y As Integer, ByVal nr As Integer) As Boolean
        If nr < 0 Or nr > game.Data.AreaCounter Then Return False
        If game.Data.AreaObj(nr).Slot < 0 Then Return False
        Return game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.AreaObj(nr).Slot) = game.Data.AreaObj(nr).Code
    End Function

    ''' <summary>
    ''' True when the hex itself or one of its neighbours holds a location on a hex owned by the
    ''' hex's own regime or an ally of it.
    ''' </summary>
    Public Function IsHexNextOnOrNextToFriendlyLoc(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim dir, reg As Integer
        Dim tcoord As Coordinate

        reg = game.Data.MapObj(map).HexObj(x, y).Regime
        If reg < 0 Then Return False
        For dir = 0 To 6
            If dir = 0 Then
                tcoord.x = x
                tcoord.y = y
                tcoord.onmap = True
            Else
                tcoord = HexNeighbour(x, y, map, dir)
            End If
            If tcoord.onmap Then
                If game.Data.MapObj(map).HexObj(tcoord.x, tcoord.y).Location > -1 Then
                    If IsAlliedOrSelf(reg, game.Data.MapObj(map).HexObj(tcoord.x, tcoord.y).Regime, False) Then Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the hex has the landscape type landscapeNr.
    ''' </summary>
    Public Function IsTerrainTypeOnLoc(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal landscapeNr As Integer) As Boolean
        Return game.Data.MapObj(map).HexObj(x, y).LandscapeType = landscapeNr
    End Function

    ''' <summary>
    ''' True when a side of the hex carries a river of a type that is drawn on both hexes (river
    ''' types marked drawInteriorOnly do not count).
    ''' </summary>
    Public Function HasHexRiver(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim side As Integer

        For side = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RiverType(side) > -1 Then
                If game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(side)).drawInteriorOnly = False Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when a side of the hex carries any river, interior-only river types included.
    ''' </summary>
    Public Function HasHexRiverOrInteriorRiver(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim side As Integer

        For side = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RiverType(side) > -1 Then Return True
        Next
        Return False
    End Function

    Public Function HasHexRoad(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Return HexRoadCount(x, y, map) > 0
    End Function

    ''' <summary>
    ''' The number of sides of the hex that carry a road.
    ''' </summary>
    Public Function HexRoadCount(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim side, count As Integer

        For side = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RoadType(side) > -1 Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' True when a side of the hex has an intact bridge.
    ''' </summary>
    Public Function HasHexBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim side As Integer

        For side = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).Bridge(side) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when a side of the hex has a road crossing a river without a bridge, which is what a
    ''' blown bridge leaves.
    ''' </summary>
    Public Function HasHexBrokenBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim side As Integer

        For side = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RoadType(side) > -1 And game.Data.MapObj(map).HexObj(x, y).RiverType(side) > -1 Then
                If game.Data.MapObj(map).HexObj(x, y).Bridge(side) = False Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when a unit on map 0 hex (x, y) has naval subformations.
    ''' </summary>
    Public Function HasHexNavyUnit(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim i As Integer

        For i = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            If HasUnitNavySF(game.Data.MapObj(0).HexObj(x, y).UnitList(i)) Then Return True
        Next
        Return False
    End Function

    '----------------------------------------------------------------------------------------------
    ' Regime relations (RegimeRel: 0 war, 1 peace, 2 alliance)
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' True when reg2 is reg1 itself, its ally, or its uber regime or vassal. With
    ''' onlyWhenSharingRecon, allies count only while allies share recon (RuleVar 328).
    ''' </summary>
    Public Function IsAlliedOrSelf(ByVal reg1 As Integer, ByVal reg2 As Integer, Optional ByVal onlyWhenSharingRecon As Boolean = False) As Boolean
        If reg1 < 0 Or reg2 < 0 Then Return False
        If reg1 > game.Data.RegimeCounter Or reg2 > game.Data.RegimeCounter Then Return False
        If reg1 = reg2 Then Return True
        If onlyWhenSharingRecon And game.Data.RuleVar(328) < 1 Then Return False
        If game.Data.RegimeObj(reg1).UberRegime = reg2 Or game.Data.RegimeObj(reg2).UberRegime = reg1 Then Return True
        If game.Data.RegimeObj(reg1).RegimeRel(reg2) = 2 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True when reg1 is at war with reg2 (an unowned side or the same regime is never hostile).
    ''' </summary>
    Public Function IsHostileNotSelf(ByVal reg1 As Integer, ByVal reg2 As Integer) As Boolean
        If reg1 < 0 Or reg2 < 0 Then Return False
        If reg1 > game.Data.RegimeCounter Or reg2 > game.Data.RegimeCounter Then Return False
        If reg1 = reg2 Then Return False
        Return game.Data.RegimeObj(reg1).RegimeRel(reg2) = 0
    End Function

    ''' <summary>
    ''' As IsHostileNotSelf, but both regimes are first replaced by their uber regime, so a vassal
    ''' counts as its master.
    ''' </summary>
    Public Function IsHostileNotSelf2(ByVal reg1 As Integer, ByVal reg2 As Integer) As Boolean
        If reg1 < 0 Or reg2 < 0 Then Return False
        If reg1 > game.Data.RegimeCounter Or reg2 > game.Data.RegimeCounter Then Return False
        If game.Data.RegimeObj(reg1).UberRegime > -1 Then reg1 = game.Data.RegimeObj(reg1).UberRegime
        If game.Data.RegimeObj(reg2).UberRegime > -1 Then reg2 = game.Data.RegimeObj(reg2).UberRegime
        Return IsHostileNotSelf(reg1, reg2)
    End Function

    ''' <summary>
    ''' True when two different regimes are at peace without being allied.
    ''' </summary>
    Public Function IsNeutral(ByVal reg1 As Integer, ByVal reg2 As Integer) As Boolean
        If reg1 < 0 Or reg2 < 0 Then Return False
        If reg1 > game.Data.RegimeCounter Or reg2 > game.Data.RegimeCounter Then Return False
        If reg1 = reg2 Then Return False
        Return game.Data.RegimeObj(reg1).RegimeRel(reg2) = 1
    End Function

    ''' <summary>
    ''' True when the regime is put to sleep (an unowned hex, -1, is never asleep).
    ''' </summary>
    Public Function IsSleeping(ByVal reg As Integer) As Boolean
        If reg < 0 Or reg > game.Data.RegimeCounter Then Return False
        Return game.Data.RegimeObj(reg).Sleep
    End Function

    ''' <summary>
    ''' True when the regime or the uber regime it belongs to is asleep.
    ''' </summary>
    Public Function IsASleep(ByVal reg As Integer) As Boolean
        If reg < 0 Or reg > game.Data.RegimeCounter Then Return False
        If game.Data.RegimeObj(reg).Sleep Then Return True
        If game.Data.RegimeObj(reg).UberRegime > -1 Then Return IsSleeping(game.Data.RegimeObj(reg).UberRegime)
        Return False
    End Function

    '----------------------------------------------------------------------------------------------
    ' Unit composition and command chain (SFType Theater: 0 land, 1 navy, 2 air)
    '----------------------------------------------------------------------------------------------

    Public Function HasUnitlandSF(ByVal unr As Integer) As Boolean
        Dim i As Integer

        For i = 0 To game.Data.UnitObj(unr).SFCount
            If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).Theater = 0 Then Return True
        Next
        Return False
    End Function

    Public Function HasUnitNavySF(ByVal unr As Integer) As Boolean
        Dim i As Integer

        If unr < 0 Then Return False
        For i = 0 To game.Data.UnitObj(unr).SFCount
            If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).Theater = 1 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the unit has air subformations. alsoPassengers and alsoTransported also look at
    ''' the units it carries; onlyWithAp counts only air subformations that have action points
    ''' left.
    ''' </summary>
    Public Function HasUnitAirSF(ByVal unr As Integer, Optional ByVal alsoPassengers As Boolean = False, Optional ByVal alsoTransported As Boolean = False, Optional ByVal onlyWithAp As Boolean = False) As Boolean
        Dim i, sfnr As Integer

        If unr < 0 Then Return False
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater = 2 Then
                If onlyWithAp = False Or game.Data.SFObj(sfnr).Ap > 0 Then Return True
            End If
        Next
        If alsoPassengers Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                If HasUnitAirSF(game.Data.UnitObj(unr).PassengerList(i), False, False, onlyWithAp) Then Return True
            Next
        End If
        If alsoTransported Then
            For i = 0 To game.Data.UnitObj(unr).TransportCounter
                If HasUnitAirSF(game.Data.UnitObj(unr).TransportList(i), False, False, onlyWithAp) Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the unit has subformations that can fire at range (ArtRange above 0).
    ''' </summary>
    Public Function HasUnitArtSF(ByVal unr As Integer, ByRef tdata As DataClass) As Boolean
        Dim i As Integer

        If unr < 0 Then Return False
        For i = 0 To tdata.UnitObj(unr).SFCount
            If tdata.SFTypeObj(tdata.SFObj(tdata.UnitObj(unr).SFList(i)).Type).ArtRange > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when hq is somewhere above unr in its command chain (the unit itself does not count).
    ''' </summary>
    Public Function IsUnitInHQChain(ByVal unr As Integer, ByVal hq As Integer) As Boolean
        Dim cur, steps As Integer

        If unr < 0 Or hq < 0 Then Return False
        cur = game.Data.UnitObj(unr).HQ
        Do While cur > -1 And steps <= game.Data.UnitCounter
            If cur = hq Then Return True
            cur = game.Data.UnitObj(cur).HQ
            steps += 1
        Loop
        Return False
    End Function

    ''' <summary>
    ''' True when hq is somewhere above the unit in its command chain.
    ''' </summary>
    Public Function HasUnitHQSomewhereUp(ByVal unr As Integer, ByVal hq As Integer) As Boolean
        Return IsUnitInHQChain(unr, hq)
    End Function

    ''' <summary>
    ''' The number of HQ levels under the HQ: 0 when no HQ reports to it, 1 when HQs report to it
    ''' that have none under them, and so on.
    ''' </summary>
    Public Function HowmanyHQsBelow(ByVal hq As Integer, Optional ByVal depth As Integer = 0) As Integer
        Dim i, levels, sublevels As Integer

        If depth > 20 Then Return 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = hq And game.Data.UnitObj(i).IsHQ And i <> hq Then
                sublevels = 1 + HowmanyHQsBelow(i, depth + 1)
                If sublevels > levels Then levels = sublevels
            End If
        Next
        Return levels
    End Function

    ''' <summary>
    ''' True when the unit's historical unit is a battlegroup.
    ''' </summary>
    Public Function CheckIsBattlegroup(ByVal unr As Integer) As Boolean
        If unr < 0 Then Return False
        If game.Data.UnitObj(unr).Historical < 0 Then Return False
        Return game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).BattleGroup > 0
    End Function

    '----------------------------------------------------------------------------------------------
    ' Defensive lines (RuleVar 711). A line has one base unit (defLineModeHisID -2) and members
    ' whose defLineModeHisID is the ID of the base unit's historical unit.
    '----------------------------------------------------------------------------------------------

    Public Function IsDefensiveLineUnit(ByVal unr As Integer) As Boolean
        If game.Data.RuleVar(711) < 1 Then Return False
        Return game.Data.UnitObj(unr).defLineModeHisID <> -1
    End Function

    ''' <summary>
    ''' The units of the defensive line unr belongs to, base first. level is the place of unr in
    ''' the list and maxLevel the index of the last unit. A unit in no line gives a list holding
    ''' only itself.
    ''' </summary>
    Public Function DefensiveLinesHelperGetBaseInfo(ByVal unr As Integer, ByRef level As Integer, ByRef maxLevel As Integer) As SimpleList
        Dim list As New SimpleList
        Dim baseUnit, hisId, i As Integer

        baseUnit = -1
        If game.Data.UnitObj(unr).defLineModeHisID = -2 Then
            baseUnit = unr
        ElseIf game.Data.UnitObj(unr).defLineModeHisID >= 0 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).defLineModeHisID = -2 And game.Data.UnitObj(i).Historical > -1 And game.Data.UnitObj(i).PreDef = -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).ID = game.Data.UnitObj(unr).defLineModeHisID Then
                        baseUnit = i
                        Exit For
                    End If
                End If
            Next
        End If
        If baseUnit = -1 Then
            list.Add(unr, 1, 0, 0, 0, 0, 0, True, False)
            level = 0
            maxLevel = 0
            Return list
        End If
        list.Add(baseUnit, 1, 0, 0, 0, 0, 0, True, False)
        If game.Data.UnitObj(baseUnit).Historical > -1 Then
            hisId = game.Data.HistoricalUnitObj(game.Data.UnitObj(baseUnit).Historical).ID
            For i = 0 To game.Data.UnitCounter
                If i <> baseUnit And game.Data.UnitObj(i).defLineModeHisID = hisId And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = game.Data.UnitObj(baseUnit).Regime Then
                    list.Add(i, 1, 0, 0, 0, 0, 0, True, False)
                End If
            Next
        End If
        level = list.FindNr(unr)
        maxLevel = list.Counter
        Return list
    End Function

    ''' <summary>
    ''' Keeps a defensive line member valid: a member without a base unit of its own regime leaves
    ''' the line (when resetInvalid is set); a valid member that is no HQ takes the HQ of its base.
    ''' </summary>
    Public Sub DefensiveLinesAssureRules(ByVal unr As Integer, Optional ByVal resetInvalid As Boolean = True)
        Dim list As SimpleList
        Dim level, maxLevel, baseUnit As Integer

        If game.Data.UnitObj(unr).defLineModeHisID < 0 Then Exit Sub
        list = DefensiveLinesHelperGetBaseInfo(unr, level, maxLevel)
        baseUnit = list.Id(0)
        If baseUnit = unr Or game.Data.UnitObj(baseUnit).Regime <> game.Data.UnitObj(unr).Regime Then
            If resetInvalid Then game.Data.UnitObj(unr).defLineModeHisID = -1
            Exit Sub
        End If
        If game.Data.UnitObj(unr).HQ <> game.Data.UnitObj(baseUnit).HQ And game.Data.UnitObj(unr).IsHQ = False Then
            game.Data.UnitObj(unr).HQ = game.Data.UnitObj(baseUnit).HQ
        End If
    End Sub

    '----------------------------------------------------------------------------------------------
    ' Messages and chat
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Appends a message to the regime's message list: text, front picture (-1 none, 10000 +
    ''' historical for an officer portrait), style, note and name (the tab title).
    ''' </summary>
    Public Sub AddMessageForOne(ByVal text As String, ByVal regnr As Integer, ByVal frontPic As Integer, ByVal style As Integer, ByVal note As String, ByVal name As String)
        Dim nr As Integer

        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Exit Sub
        With game.Data.RegimeObj(regnr)
            .MessCounter += 1
            nr = .MessCounter
            ReDim Preserve .MessString(nr)
            ReDim Preserve .MessBackPic(nr)
            ReDim Preserve .MessFrontPic(nr)
            ReDim Preserve .MessWav(nr)
            ReDim Preserve .MesStyle(nr)
            ReDim Preserve .MesNote(nr)
            ReDim Preserve .MesNote2(nr)
            ReDim Preserve .MesGroup(nr)
            ReDim Preserve .MesName(nr)
            ReDim Preserve .MesChosen(nr)
            ReDim Preserve .MesHideFromStart(nr)
            ReDim Preserve .MesHideFromTab(nr)
            .MessString(nr) = text
            .MessBackPic(nr) = -1
            .MessFrontPic(nr) = frontPic
            .MessWav(nr) = ""
            .MesStyle(nr) = style
            .MesNote(nr) = note
            .MesNote2(nr) = ""
            .MesGroup(nr) = 0
            .MesName(nr) = name
            .MesChosen(nr) = 0
            .MesHideFromStart(nr) = False
            .MesHideFromTab(nr) = False
        End With
    End Sub

    ''' <summary>
    ''' Appends the same message to every regime.
    ''' </summary>
    Public Sub AddMessageForAll(ByVal text As String, ByVal frontPic As Integer, ByVal style As Integer, ByVal note As String)
        Dim regnr As Integer

        For regnr = 0 To game.Data.RegimeCounter
            AddMessageForOne(text, regnr, frontPic, style, note, "")
        Next
    End Sub

    ''' <summary>
    ''' Moves message fromNr of the regime whose turn it is to slot toNr; the messages in between
    ''' move one place down.
    ''' </summary>
    Public Sub MoveMessageUpToSlot(ByVal fromNr As Integer, ByVal toNr As Integer)
        Dim i As Integer
        Dim tString, tWav, tNote, tNote2, tName As String
        Dim tBack, tFront, tStyle, tGroup, tChosen As Integer
        Dim tHideStart, tHideTab As Boolean

        With game.Data.RegimeObj(game.Data.Turn)
            If fromNr <= toNr Or fromNr > .MessCounter Or toNr < 0 Then Exit Sub
            tString = .MessString(fromNr)
            tBack = .MessBackPic(fromNr)
            tFront = .MessFrontPic(fromNr)
            tWav = .MessWav(fromNr)
            tStyle = .MesStyle(fromNr)
            tNote = .MesNote(fromNr)
            tNote2 = .MesNote2(fromNr)
            tGroup = .MesGroup(fromNr)
            tName = .MesName(fromNr)
            tChosen = .MesChosen(fromNr)
            tHideStart = .MesHideFromStart(fromNr)
            tHideTab = .MesHideFromTab(fromNr)
            For i = fromNr To toNr + 1 Step -1
                .MessString(i) = .MessString(i - 1)
                .MessBackPic(i) = .MessBackPic(i - 1)
                .MessFrontPic(i) = .MessFrontPic(i - 1)
                .MessWav(i) = .MessWav(i - 1)
                .MesStyle(i) = .MesStyle(i - 1)
                .MesNote(i) = .MesNote(i - 1)
                .MesNote2(i) = .MesNote2(i - 1)
                .MesGroup(i) = .MesGroup(i - 1)
                .MesName(i) = .MesName(i - 1)
                .MesChosen(i) = .MesChosen(i - 1)
                .MesHideFromStart(i) = .MesHideFromStart(i - 1)
                .MesHideFromTab(i) = .MesHideFromTab(i - 1)
            Next
            .MessString(toNr) = tString
            .MessBackPic(toNr) = tBack
            .MessFrontPic(toNr) = tFront
            .MessWav(toNr) = tWav
            .MesStyle(toNr) = tStyle
            .MesNote(toNr) = tNote
            .MesNote2(toNr) = tNote2
            .MesGroup(toNr) = tGroup
            .MesName(toNr) = tName
            .MesChosen(toNr) = tChosen
            .MesHideFromStart(toNr) = tHideStart
            .MesHideFromTab(toNr) = tHideTab
        End With
    End Sub

    ''' <summary>
    ''' Adds a PBEM chat message from regime id fromRegId to regime id toRegId (-1 everyone), with
    ''' the player names, stamped with the current round and turn.
    ''' </summary>
    Public Sub AddChatMes(ByVal fromRegId As Integer, ByVal toRegId As Integer, ByVal text As String, ByVal fromPlayer As String, ByVal toPlayer As String)
        Dim nr As Integer

        With game.Data
            .chatMesCounter += 1
            nr = .chatMesCounter
            ReDim Preserve .chatMesFrom(nr)
            ReDim Preserve .chatMesTo(nr)
            ReDim Preserve .chatMesFromPlayer(nr)
            ReDim Preserve .chatMesToPlayer(nr)
            ReDim Preserve .chatMesText(nr)
            ReDim Preserve .chatMesVersion(nr)
            ReDim Preserve .chatMesRound(nr)
            ReDim Preserve .chatMesTurn(nr)
            .chatMesFrom(nr) = fromRegId
            .chatMesTo(nr) = toRegId
            .chatMesFromPlayer(nr) = fromPlayer
            .chatMesToPlayer(nr) = toPlayer
            .chatMesText(nr) = text
            .chatMesVersion(nr) = .Version
            .chatMesRound(nr) = .Round
            .chatMesTurn(nr) = .Turn
        End With
    End Sub

    ''' <summary>
    ''' Takes every card of type cardnr out of the regime's hand.
    ''' </summary>
    Public Sub RemoveAllActionCardofType(ByVal regnr As Integer, ByVal cardnr As Integer)
        Dim i As Integer

        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Exit Sub
        For i = game.Data.RegimeObj(regnr).ActionCardCounter To 0 Step -1
            If game.Data.RegimeObj(regnr).ActionCard(i) = cardnr Then game.Data.RegimeObj(regnr).RemoveActionCard(i)
        Next
    End Sub

    '----------------------------------------------------------------------------------------------
    ' Files, display and preferences
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Packs the file into a zip archive holding it as its only entry, in place, so the file name
    ''' stays the same (a zipped .se1 save or the zipped master log).
    ''' </summary>
    Public Sub ZipFile(ByVal fileloc As String)
        Dim content As Byte()
        Dim outStream As FileStream
        Dim zipStream As ZipOutputStream
        Dim entry As ZipEntry

        If File.Exists(fileloc) = False Then Exit Sub
        content = File.ReadAllBytes(fileloc)
        outStream = New FileStream(fileloc, FileMode.Create, FileAccess.Write)
        zipStream = New ZipOutputStream(outStream)
        zipStream.SetLevel(6)
        entry = New ZipEntry(Path.GetFileName(fileloc))
        entry.DateTime = DateTime.Now
        entry.Size = content.Length
        zipStream.PutNextEntry(entry)
        zipStream.Write(content, 0, content.Length)
        zipStream.CloseEntry()
        zipStream.Finish()
        zipStream.Close()
        outStream.Close()
    End Sub

    ''' <summary>
    ''' Unpacks a file made by ZipFile in place. A file that is not a zip archive (it does not start
    ''' with "PK") is left as it is, so unpacked scenarios load as well.
    ''' </summary>
    Public Sub Unzip(ByVal fileloc As String)
        Dim header(3) As Byte
        Dim inStream As FileStream
        Dim zipStream As ZipInputStream
        Dim entry As ZipEntry
        Dim memory As MemoryStream
        Dim buffer(65535) As Byte
        Dim count As Integer

        If File.Exists(fileloc) = False Then Exit Sub
        inStream = New FileStream(fileloc, FileMode.Open, FileAccess.Read)
        count = inStream.Read(header, 0, 4)
        If count < 4 OrElse header(0) <> 80 OrElse header(1) <> 75 OrElse header(2) <> 3 OrElse header(3) <> 4 Then
            inStream.Close()
            Exit Sub
        End If
        inStream.Position = 0
        zipStream = New ZipInputStream(inStream)
        memory = New MemoryStream
        entry = zipStream.GetNextEntry()
        If Not IsNothing(entry) Then
            Do
                count = zipStream.Read(buffer, 0, buffer.Length)
                If count <= 0 Then Exit Do
                memory.Write(buffer, 0, count)
            Loop
        End If
        zipStream.Close()
        inStream.Close()
        If IsNothing(entry) Then Exit Sub
        File.WriteAllBytes(fileloc, memory.ToArray())
        memory.Close()
    End Sub

    ''' <summary>
    ''' Asks for a file name to save to. Returns the chosen path, or "" when cancelled.
    ''' </summary>
    Public Function SaveSomething(ByVal filter As String, ByVal title As String, ByVal initialDir As String, Optional ByVal createPrompt As Boolean = False) As String
        Dim dialog As New SaveFileDialog
        Dim result As String

        result = ""
        dialog.Filter = filter
        dialog.Title = title
        dialog.InitialDirectory = initialDir
        dialog.CreatePrompt = createPrompt
        dialog.OverwritePrompt = True
        dialog.RestoreDirectory = True
        If dialog.ShowDialog() = DialogResult.OK Then
            result = dialog.FileName
        End If
        dialog.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Loads the scenario or save that Data.LoadGame names (relative to AppPath): a working copy is
    ''' unzipped and deserialized, and the new data gets its graphics and a new DC2 AI. The caller
    ''' then returns to the game loop screen.
    ''' </summary>
    Public Sub LoadGameNow()
        Dim fileloc As String
        Dim tempFile As String

        fileloc = game.Data.LoadGame
        If File.Exists(fileloc) = False Then fileloc = game.AppPath & game.Data.LoadGame
        game.Data.LoadGame = ""
        If File.Exists(fileloc) = False Then
            MsgBox("Load specified file that does not exist: " & fileloc, MsgBoxStyle.OkOnly)
            Exit Sub
        End If
        tempFile = Path.Combine(Path.GetTempPath(), "loadgame_" & Path.GetFileName(fileloc))
        File.Copy(fileloc, tempFile, True)
        Unzip(tempFile)
        game.Data = DataClass.deserialize(tempFile)
        File.Delete(tempFile)
        game.Data.LoadGame = ""
        game.Data.LoadGraphics(game.FormRef)
        game.DC2AIObj = New DC2AIClass(game)
        game.EditObj.UnitSelected = -1
        game.EditObj.OrderType = 0
        game.EditObj.MapSelected = 0
        game.EditObj.TempCoordList = New CoordList
        game.SelectX = -1
        game.SelectY = -1
        game.CornerX = 0
        game.CornerY = 0
        RedimTempValue(9999)
        RedimTempCameFrom()
        RedimTempValue2(9999)
        RedimTempAttack(True)
        ' MapWindowClass2 reads it on every right click of a move or fire order.
        RedimTempValueSpecial(0)
    End Sub

    ''' <summary>
    ''' Runs the game at DoubleSizePercentage of the real screen: the game works on a screen of
    ''' RealScreen * 100 / percentage (3840x2160 at 200% gives 1920x1080), and the form scales mouse
    ''' positions by doubleModX and doubleModY.
    ''' </summary>
    Public Sub SwitchResolution(ByRef tform As Form1)
        Dim percentage As Integer

        percentage = game.EditObj.DoubleSizePercentage
        If percentage < 1 Then percentage = 100
        game.ScreenWidth = CInt(Math.Floor(game.RealScreenWidth * 100 / percentage))
        game.ScreenHeight = CInt(Math.Floor(game.RealScreenHeight * 100 / percentage))
        tform.doubleModX = CSng(game.ScreenWidth / game.RealScreenWidth)
        tform.doubleModY = CSng(game.ScreenHeight / game.RealScreenHeight)
    End Sub

    ''' <summary>
    ''' Saves a picture of the whole map as screenshots/(scenario)_(name)_r(round)_t(turn).jpg, 40
    ''' by 32 pixels per hex with odd columns half a hex lower.
    ''' </summary>
    Public Sub doscreenshot(ByVal name As String, ByVal map As Integer)
        Dim bm As Bitmap
        Dim g As Graphics
        Dim hexBitmap As Bitmap
        Dim x, y, ty As Integer
        Dim dirName, fileName As String

        dirName = game.AppPath & "screenshots"
        If Directory.Exists(dirName) = False Then Directory.CreateDirectory(dirName)
        fileName = dirName & "/" & game.Data.Name & "_" & name & "_r" & game.Data.Round.ToString & "_t" & game.Data.Turn.ToString & ".jpg"
        bm = New Bitmap((game.Data.MapObj(map).MapWidth + 1) * 40, (game.Data.MapObj(map).MapHeight + 1) * 32 + 16, Imaging.PixelFormat.Format24bppRgb)
        bm.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g = Graphics.FromImage(bm)
        For x = 0 To game.Data.MapObj(map).MapWidth
            For y = 0 To game.Data.MapObj(map).MapHeight
                hexBitmap = game.CustomBitmapObj.DrawHex(x, y, map, False, False, False, Nothing, 0, 0, 255, 0, False, True, False, Nothing, False)
                ty = y * 32
                If x Mod 2 = 1 Then ty += 16
                If Not IsNothing(hexBitmap) Then DrawMod.DrawScaled(g, hexBitmap, x * 40, ty, 40, 32, False)
            Next
        Next
        g.Dispose()
        bm.Save(fileName, Imaging.ImageFormat.Jpeg)
        bm.Dispose()
    End Sub

    ''' <summary>
    ''' Free space in megabytes on the drive that holds the given path ("C:" or, without a drive
    ''' letter, the game's own directory); 0 when it cannot be found, which callers do not treat as
    ''' a full disk.
    ''' </summary>
    Public Function CheckDiskSpace(ByVal drive As String) As Integer
        Dim info As DriveInfo

        Try
            If Len(drive) < 1 Then drive = game.AppPath
            If Len(drive) < 1 Then drive = AppDomain.CurrentDomain.BaseDirectory
            info = New DriveInfo(Path.GetPathRoot(Path.GetFullPath(drive & Path.DirectorySeparatorChar)))
            Return CInt(Math.Min(Integer.MaxValue, info.AvailableFreeSpace \ (1024L * 1024L)))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads the vidcom collection preferences from vidcomprefs.txt in the game directory into
    ''' EditObj.se1_vidcomPrefs: one "collection,value" line each (value 0 most wanted up to 99
    ''' never). Without the file the preferences stay empty.
    ''' </summary>
    Public Sub LoadVidcomPrefs()
        Dim fileloc As String
        Dim lines As String()
        Dim parts As String()
        Dim i As Integer

        game.EditObj.se1_vidcomPrefs = Nothing
        fileloc = game.AppPath & "vidcomprefs.txt"
        If File.Exists(fileloc) = False Then Exit Sub
        game.EditObj.se1_vidcomPrefs = New SimpleStringList
        lines = File.ReadAllLines(fileloc)
        For i = 0 To lines.Length - 1
            parts = lines(i).Split(","c)
            If parts.Length >= 2 Then
                If Len(Trim(parts(0))) > 0 Then game.EditObj.se1_vidcomPrefs.AddWeight(Trim(parts(0)), CInt(Val(parts(1))))
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when the new vidcom graphics are used: they must be allowed, and the regime (the one
    ''' whose turn it is for -1) must have chosen them. With a background name, the new graphics
    ''' index must also hold a vidcom group of that name.
    ''' </summary>
    Public Function useNewGfxVidcom(ByVal background As String, ByVal regnr As Integer) As Boolean
        If game.allowNewGfxVidcom = False Then Return False
        If regnr < 0 Then regnr = game.Data.Turn
        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Return game.EditObj.prefsNewGfxVidcom
        If game.Data.RegimeObj(regnr).newGfxVidcom = False Then Return False
        If Len(background) > 0 Then
            If IsNothing(game.CustomBitmapObj.GetVidcomObj(background)) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' True when the new portrait graphics are allowed and present.
    ''' </summary>
    Public Function useNewGfxPortrait() As Boolean
        If game.allowNewGfxPortrait = False Then Return False
        Return game.CustomBitmapObj.seNewGfxPortraitCounter > -1
    End Function

    ''' <summary>
    ''' A number as letters, the way air bridges are named: 1 A, 26 Z, 27 AA, 28 AB. 0 and less give
    ''' "A" as well.
    ''' </summary>
    Public Function CovertNumberToLetter(ByVal nr As Integer) As String
        Dim result As String
        Dim rest As Integer

        result = ""
        If nr < 1 Then nr = 1
        Do While nr > 0
            rest = (nr - 1) Mod 26
            result = Chr(65 + rest) & result
            nr = (nr - 1) \ 26
        Loop
        Return result
    End Function

    '----------------------------------------------------------------------------------------------
    ' Scratch matrices of EditObj (one per map) and the regime statistics
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Makes EditObj.TempValue anew for every map of tdata (game.Data for Nothing), every hex
    ''' holding startValue (9999 means unreachable to the move predictions).
    ''' </summary>
    Public Sub RedimTempValue(ByVal startValue As Integer, Optional ByVal tdata As DataClass = Nothing)
        If IsNothing(tdata) Then tdata = game.Data
        game.EditObj.TempValue = NewTempMatrices(startValue, tdata)
    End Sub

    Public Sub RedimTempValue2(ByVal startValue As Integer)
        game.EditObj.TempValue2 = NewTempMatrices(startValue, game.Data)
    End Sub

    Public Sub RedimTempValue3(ByVal startValue As Integer)
        game.EditObj.TempValue3 = NewTempMatrices(startValue, game.Data)
    End Sub

    Public Sub RedimTempValueSpecial(ByVal startValue As Integer)
        game.EditObj.TempValueSpecial = NewTempMatrices(startValue, game.Data)
    End Sub

    Public Sub RedimTempValueSpecial2(ByVal startValue As Integer)
        game.EditObj.TempValueSpecial2 = NewTempMatrices(startValue, game.Data)
    End Sub

    ''' <summary>
    ''' A new matrix for every map of tdata, every hex holding startValue: the scratch matrices of
    ''' EditObj (TempValue, TempValue2 ...) are made by this.
    ''' </summary>
    Private Function NewTempMatrices(ByVal startValue As Integer, ByVal tdata As DataClass) As MapMatrix2()
        Dim m, x, y As Integer
        Dim mats() As MapMatrix2

        ReDim mats(tdata.MapCounter)
        For m = 0 To tdata.MapCounter
            mats(m) = New MapMatrix2(tdata.MapObj(m).MapWidth, tdata.MapObj(m).MapHeight)
            If startValue <> 0 Then
                For x = 0 To tdata.MapObj(m).MapWidth
                    For y = 0 To tdata.MapObj(m).MapHeight
                        mats(m).Value(x, y) = startValue
                    Next
                Next
            End If
        Next
        Return mats
    End Function

    ''' <summary>
    ''' Makes the supply preview matrices anew: TempSup holding startValue on every hex and
    ''' TempSupCameFrom with no predecessor anywhere.
    ''' </summary>
    Public Sub RedimTempSup(ByVal startValue As Integer)
        Dim m As Integer

        game.EditObj.TempSup = NewTempMatrices(startValue, game.Data)
        ReDim game.EditObj.TempSupCameFrom(game.Data.MapCounter)
        For m = 0 To game.Data.MapCounter
            game.EditObj.TempSupCameFrom(m) = New MapMatrix2Coordinate(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
        Next
    End Sub

    ''' <summary>
    ''' Makes EditObj.TempCameFrom anew for every map of tdata (game.Data for Nothing), with no
    ''' predecessor (onmap False, as a new Coordinate has it) on any hex.
    ''' </summary>
    Public Sub RedimTempCameFrom(Optional ByVal tdata As DataClass = Nothing)
        Dim m As Integer

        If IsNothing(tdata) Then tdata = game.Data
        ReDim game.EditObj.TempCameFrom(tdata.MapCounter)
        For m = 0 To tdata.MapCounter
            game.EditObj.TempCameFrom(m) = New MapMatrix2Coordinate(tdata.MapObj(m).MapWidth, tdata.MapObj(m).MapHeight)
        Next
    End Sub

    ''' <summary>
    ''' Makes EditObj.TempAttack anew for every map of tdata (game.Data for Nothing): per hex and
    ''' side whether an attack can come in from there, all set to startValue.
    ''' </summary>
    Public Sub RedimTempAttack(ByVal startValue As Boolean, Optional ByVal tdata As DataClass = Nothing)
        Dim m, x, y, side As Integer

        If IsNothing(tdata) Then tdata = game.Data
        ReDim game.EditObj.TempAttack(tdata.MapCounter)
        For m = 0 To tdata.MapCounter
            game.EditObj.TempAttack(m) = New MapMatrix2Plus6(tdata.MapObj(m).MapWidth, tdata.MapObj(m).MapHeight)
            If startValue Then
                For x = 0 To tdata.MapObj(m).MapWidth
                    For y = 0 To tdata.MapObj(m).MapHeight
                        For side = 0 To 5
                            game.EditObj.TempAttack(m).Value(x, y, side) = True
                        Next
                    Next
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sizes every regime's statistics to the current SF types, item types and rounds (one round
    ''' ahead), keeping the figures already recorded. Used at game start and when regimes are
    ''' added.
    ''' </summary>
    Public Sub RedimStats()
        Dim r, i, j, rounds As Integer
        Dim oldKills(,), oldLoss(,), oldPresent(,), oldProd(,), oldExtra(,) As Integer
        Dim oldKilled(), oldProdLost() As Integer

        rounds = Math.Max(0, game.Data.Round) + 1
        For r = 0 To game.Data.RegimeCounter
            With game.Data.RegimeObj(r)
                oldKills = .SKills
                oldLoss = .SLoss
                oldPresent = .SPresent
                oldProd = .SProd
                oldExtra = .ExtraStat
                oldKilled = .SASKilled
                oldProdLost = .SASProdLost
                ReDim .SKills(game.Data.SFTypeCounter, rounds)
                ReDim .SLoss(game.Data.SFTypeCounter, rounds)
                ReDim .SPresent(game.Data.SFTypeCounter, rounds)
                ReDim .SASKilled(game.Data.SFTypeCounter)
                ReDim .SProd(game.Data.ItemTypeCounter, rounds)
                ReDim .SASProdLost(game.Data.ItemTypeCounter)
                ReDim .ExtraStat(2, rounds)
                For i = 0 To game.Data.SFTypeCounter
                    For j = 0 To rounds
                        If Not IsNothing(oldKills) Then
                            If i <= oldKills.GetUpperBound(0) And j <= oldKills.GetUpperBound(1) Then .SKills(i, j) = oldKills(i, j)
                        End If
                        If Not IsNothing(oldLoss) Then
                            If i <= oldLoss.GetUpperBound(0) And j <= oldLoss.GetUpperBound(1) Then .SLoss(i, j) = oldLoss(i, j)
                        End If
                        If Not IsNothing(oldPresent) Then
                            If i <= oldPresent.GetUpperBound(0) And j <= oldPresent.GetUpperBound(1) Then .SPresent(i, j) = oldPresent(i, j)
                        End If
                    Next
                    If Not IsNothing(oldKilled) Then
                        If i <= oldKilled.GetUpperBound(0) Then .SASKilled(i) = oldKilled(i)
                    End If
                Next
                For i = 0 To game.Data.ItemTypeCounter
                    For j = 0 To rounds
                        If Not IsNothing(oldProd) Then
                            If i <= oldProd.GetUpperBound(0) And j <= oldProd.GetUpperBound(1) Then .SProd(i, j) = oldProd(i, j)
                        End If
                    Next
                    If Not IsNothing(oldProdLost) Then
                        If i <= oldProdLost.GetUpperBound(0) Then .SASProdLost(i) = oldProdLost(i)
                    End If
                Next
                For i = 0 To 2
                    For j = 0 To rounds
                        If Not IsNothing(oldExtra) Then
                            If i <= oldExtra.GetUpperBound(0) And j <= oldExtra.GetUpperBound(1) Then .ExtraStat(i, j) = oldExtra(i, j)
                        End If
                    Next
                Next
            End With
        Next
    End Sub

    '----------------------------------------------------------------------------------------------
    ' Troops (subformations) of units
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' The subformation of the unit with this type, people and move type (moveType -1 matches
    ''' any), or -1.
    ''' </summary>
    Private Function FindUnitSF(ByVal unr As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal moveType As Integer) As Integer
        Dim i, sfnr As Integer

        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sfnr).Type = sftype And game.Data.SFObj(sfnr).People = people Then
                If moveType = -1 Or game.Data.SFObj(sfnr).MoveType = moveType Then Return sfnr
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' True when the unit can take troops of this type, people and move type: a subformation of
    ''' the same kind to join exists, or a free slot is left (8 subformations at most).
    ''' </summary>
    Public Function CanAddTroops(ByVal unr As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal moveType As Integer) As Boolean
        If unr < 0 Or unr > game.Data.UnitCounter Then Return False
        If FindUnitSF(unr, sftype, people, moveType) > -1 Then Return True
        Return game.Data.UnitObj(unr).SFCount < 7
    End Function

    ''' <summary>
    ''' Adds qty troops of type sftype and people to the unit. They join a subformation of the same
    ''' type, people and move type (the type's own move type for -1), whose figures become the
    ''' quantity-weighted average, or form a new one. supplyConsume (-1 keeps it) is averaged into
    ''' the unit's SupplyConsume the same way; ep is added.
    ''' </summary>
    Public Sub AddTroops3(ByVal unr As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal qty As Integer, ByVal xp As Integer, ByVal rdn As Integer, ByVal ap As Integer, ByVal mor As Integer, ByVal supplyConsume As Integer, ByVal entrench As Integer, ByVal offMod As Integer, ByVal defMod As Integer, Optional ByVal moveType As Integer = -1, Optional ByVal ep As Integer = 0, Optional ByVal vigor As Integer = 100)
        Dim sfnr, oldQty, totQty, unitQty, i As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        If sftype < 0 Or sftype > game.Data.SFTypeCounter Or qty < 1 Then Exit Sub
        If moveType = -1 Then moveType = game.Data.SFTypeObj(sftype).MoveType

        If supplyConsume > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                unitQty += game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty
            Next
            game.Data.UnitObj(unr).SupplyConsume = CInt((game.Data.UnitObj(unr).SupplyConsume * unitQty + supplyConsume * qty) / (unitQty + qty))
        End If

        sfnr = FindUnitSF(unr, sftype, people, moveType)
        If sfnr = -1 Then
            sfnr = game.Data.AddSF(unr)
            game.Data.SFObj(sfnr).Type = sftype
            game.Data.SFObj(sfnr).People = people
            game.Data.SFObj(sfnr).MoveType = moveType
            game.Data.SFObj(sfnr).Qty = qty
            game.Data.SFObj(sfnr).Xp = xp
            game.Data.SFObj(sfnr).Rdn = rdn
            game.Data.SFObj(sfnr).Ap = ap
            game.Data.SFObj(sfnr).Mor = mor
            game.Data.SFObj(sfnr).CurrentEntrench = entrench
            game.Data.SFObj(sfnr).initialEntrench = entrench
            game.Data.SFObj(sfnr).OffMod = offMod
            game.Data.SFObj(sfnr).DefMod = defMod
            game.Data.SFObj(sfnr).EP = ep
            game.Data.SFObj(sfnr).Vigor = vigor
        Else
            oldQty = game.Data.SFObj(sfnr).Qty
            totQty = oldQty + qty
            With game.Data.SFObj(sfnr)
                .Xp = CInt((.Xp * oldQty + xp * qty) / totQty)
                .Rdn = CInt((.Rdn * oldQty + rdn * qty) / totQty)
                .Ap = CInt((.Ap * oldQty + ap * qty) / totQty)
                .Mor = CInt((.Mor * oldQty + mor * qty) / totQty)
                .CurrentEntrench = CInt((.CurrentEntrench * oldQty + entrench * qty) / totQty)
                .OffMod = CInt((.OffMod * oldQty + offMod * qty) / totQty)
                .DefMod = CInt((.DefMod * oldQty + defMod * qty) / totQty)
                .Vigor = CInt((.Vigor * oldQty + vigor * qty) / totQty)
                .EP += ep
                .Qty = totQty
            End With
        End If
    End Sub

    ''' <summary>
    ''' Takes qty troops of type sftype and people (moveType -1: any move type) out of the unit,
    ''' from as many matching subformations as needed; an emptied subformation is removed.
    ''' </summary>
    Public Sub RemoveTroops(ByVal unr As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal qty As Integer, Optional ByVal moveType As Integer = -1)
        Dim sfnr, take As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        Do While qty > 0
            sfnr = FindUnitSF(unr, sftype, people, moveType)
            If sfnr = -1 Then Exit Do
            take = Math.Min(qty, game.Data.SFObj(sfnr).Qty)
            game.Data.SFObj(sfnr).Qty -= take
            qty -= take
            If game.Data.SFObj(sfnr).Qty <= 0 Then game.Data.RemoveSF(sfnr)
        Loop
    End Sub

    ''' <summary>
    ''' Takes qty single troops out of randomly chosen subformations of the unit.
    ''' </summary>
    Public Sub RemoveTroopsRandom(ByVal unr As Integer, ByVal qty As Integer)
        Dim i, sfnr As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For i = 1 To qty
            If game.Data.UnitObj(unr).SFCount < 0 Then Exit For
            sfnr = game.Data.UnitObj(unr).SFList(DrawMod.RandyNumber.Next(0, game.Data.UnitObj(unr).SFCount + 1))
            game.Data.SFObj(sfnr).Qty -= 1
            If game.Data.SFObj(sfnr).Qty <= 0 Then game.Data.RemoveSF(sfnr)
        Next
    End Sub

    ''' <summary>
    ''' Makes unit unr a copy of unit source (typically a predefined unit): name, HQ status, regime,
    ''' supply and standing orders, and with withTroops a copy of every subformation. The target
    ''' keeps its own position, map, historical link and predef number.
    ''' </summary>
    Public Sub CopyUnit(ByVal unr As Integer, ByVal source As Integer, Optional ByVal withTroops As Boolean = True)
        Dim i, sfnr, newsf As Integer

        If unr < 0 Or source < 0 Or unr = source Then Exit Sub
        With game.Data.UnitObj(unr)
            .Name = game.Data.UnitObj(source).Name
            .IsHQ = game.Data.UnitObj(source).IsHQ
            .Regime = game.Data.UnitObj(source).Regime
            .Supply = game.Data.UnitObj(source).Supply
            .Reserve = game.Data.UnitObj(source).Reserve
            .SupplyConsume = game.Data.UnitObj(source).SupplyConsume
            .Fuel = game.Data.UnitObj(source).Fuel
            .StockpileCurrent = game.Data.UnitObj(source).StockpileCurrent
            .moveMode = game.Data.UnitObj(source).moveMode
            .Red = game.Data.UnitObj(source).Red
            .Green = game.Data.UnitObj(source).Green
            .Blue = game.Data.UnitObj(source).Blue
            .SODefendPercent = game.Data.UnitObj(source).SODefendPercent
            .SOSupReqPercent = game.Data.UnitObj(source).SOSupReqPercent
            .SOInterceptRdnStop = game.Data.UnitObj(source).SOInterceptRdnStop
            .SOReplacementPercent = game.Data.UnitObj(source).SOReplacementPercent
            .SOInterceptFire = game.Data.UnitObj(source).SOInterceptFire
        End With
        If withTroops Then
            For i = 0 To game.Data.UnitObj(source).SFCount
                sfnr = game.Data.UnitObj(source).SFList(i)
                newsf = game.Data.AddSF(unr)
                game.Data.SFObj(newsf) = game.Data.SFObj(sfnr).Clone()
            Next
        End If
        SetCapForUnit(unr)
    End Sub

    ''' <summary>
    ''' Sets the unit's transport capacities from its troops: LandCap and NavyCap from Cap of the
    ''' land and naval subformations, AirCap from RailCap of all of them.
    ''' </summary>
    Public Sub SetCapForUnit(ByVal unr As Integer)
        Dim i, sfnr, tp, landCap, navyCap, airCap As Integer

        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sfnr).Type
            If game.Data.SFTypeObj(tp).Theater = 0 Then landCap += game.Data.SFTypeObj(tp).Cap * game.Data.SFObj(sfnr).Qty
            If game.Data.SFTypeObj(tp).Theater = 1 Then navyCap += game.Data.SFTypeObj(tp).Cap * game.Data.SFObj(sfnr).Qty
            airCap += game.Data.SFTypeObj(tp).RailCap * game.Data.SFObj(sfnr).Qty
        Next
        game.Data.UnitObj(unr).LandCap = landCap
        game.Data.UnitObj(unr).NavyCap = navyCap
        game.Data.UnitObj(unr).AirCap = airCap
    End Sub

    ''' <summary>
    ''' Takes all action points from the unit's troops and from the units it carries.
    ''' </summary>
    Public Sub SetUnitAPToZero(ByVal unr As Integer)
        Dim i, j, cargo As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For i = 0 To game.Data.UnitObj(unr).SFCount
            game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Ap = 0
        Next
        For j = 0 To game.Data.UnitObj(unr).PassengerCounter
            cargo = game.Data.UnitObj(unr).PassengerList(j)
            If cargo > -1 Then
                For i = 0 To game.Data.UnitObj(cargo).SFCount
                    game.Data.SFObj(game.Data.UnitObj(cargo).SFList(i)).Ap = 0
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The share (percent) of the hq's command that the unit brings along, by power points: with
    ''' allSubunits the whole formation (every unit of its historical unit), else the unit alone.
    ''' </summary>
    Public Function AddUnitToHQIsHowMuchPercentage(ByVal hq As Integer, ByVal unr As Integer, ByVal allSubunits As Boolean) As Integer
        Dim i, unitPower, hqPower As Integer

        If hq < 0 Or unr < 0 Then Return 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If i = unr Or (allSubunits And game.Data.UnitObj(unr).Historical > -1 And game.Data.UnitObj(i).Historical = game.Data.UnitObj(unr).Historical) Then
                    unitPower += GetPowerPtsAbsolute(i, False, True)
                ElseIf IsUnitInHQChain(i, hq) Then
                    hqPower += GetPowerPtsAbsolute(i, False, True)
                End If
            End If
        Next
        If unitPower + hqPower < 1 Then Return 0
        Return CInt(Math.Round(100 * unitPower / (unitPower + hqPower)))
    End Function

    ''' <summary>
    ''' Political points a change of HQ costs on top of the normal charge: the PP of the unit's
    ''' historical unit for the whole formation, or its share per subunit for one unit (at least
    ''' 1 when the formation has a cost).
    ''' </summary>
    Public Function ExtraHQSwitchPPCost(ByVal unr As Integer, ByVal wholeFormation As Boolean) As Integer
        Dim his, i, parts As Integer

        his = game.Data.UnitObj(unr).Historical
        If his < 0 Then Return 0
        If game.Data.HistoricalUnitObj(his).PP < 1 Then Return 0
        If wholeFormation Then Return game.Data.HistoricalUnitObj(his).PP
        For i = 0 To 9
            If game.Data.HistoricalUnitObj(his).SubParts(i) > -1 Then parts += 1
        Next
        If parts < 1 Then parts = 1
        Return Math.Max(1, CInt(Math.Floor(game.Data.HistoricalUnitObj(his).PP / parts)))
    End Function

    '----------------------------------------------------------------------------------------------
    ' Supply and fuel of units
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Supply the subformation uses this turn: its basic need (Qty * BasicSupplyNeed, at least 1
    ''' when it has a need), plus the supply for the combat rounds its unit fought (SupplyForAttack
    ''' per offensive and SupplyForAttackDef per defensive round). The unit's SupplyConsume is the
    ''' share of this use ApToSf found met, so it does not scale the use.
    ''' </summary>
    Public Function SFSupplyUse(ByVal sfnr As Integer) As Integer
        Dim unr, i, tp, use, offensive, defensive As Integer

        tp = game.Data.SFObj(sfnr).Type
        unr = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).SFCount > -1 Then
                If Array.IndexOf(game.Data.UnitObj(i).SFList, sfnr, 0, game.Data.UnitObj(i).SFCount + 1) > -1 Then
                    unr = i
                    Exit For
                End If
            End If
        Next
        If unr > -1 Then
            offensive = game.Data.UnitObj(unr).offensiveCombat
            defensive = game.Data.UnitObj(unr).defensiveCombat
        End If
        use = game.Data.SFTypeObj(tp).BasicSupplyNeed * game.Data.SFObj(sfnr).Qty
        If game.Data.SFTypeObj(tp).BasicSupplyNeed > 0 And use = 0 Then use = 1
        use += offensive * game.Data.SFTypeObj(tp).SupplyForAttack * game.Data.SFObj(sfnr).Qty
        use += defensive * game.Data.SFTypeObj(tp).SupplyForAttackDef * game.Data.SFObj(sfnr).Qty
        Return use
    End Function

    ''' <summary>
    ''' Supply the unit uses in a turn (basic need, as SFSupplyUse), for the subformations of one
    ''' theater (-1 all); withCombat adds one round of attack supply.
    ''' </summary>
    Public Function UnitSupplyUse(ByVal unr As Integer, ByVal withCombat As Boolean, Optional ByVal theater As Integer = -1) As Integer
        Dim i, sfnr, tp, use, total As Integer

        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sfnr).Type
            If theater = -1 Or game.Data.SFTypeObj(tp).Theater = theater Then
                use = game.Data.SFTypeObj(tp).BasicSupplyNeed * game.Data.SFObj(sfnr).Qty
                If game.Data.SFTypeObj(tp).BasicSupplyNeed > 0 And use = 0 Then use = 1
                If withCombat Then use += game.Data.SFTypeObj(tp).SupplyForAttack * game.Data.SFObj(sfnr).Qty
                total += use
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' The supply the unit can store: SupplyCarry of its subformations (one theater, -1 all).
    ''' </summary>
    Public Function UnitSupplyStore(ByVal unr As Integer, Optional ByVal theater As Integer = -1) As Integer
        Dim i, sfnr, tp, total As Integer

        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sfnr).Type
            If theater = -1 Or game.Data.SFTypeObj(tp).Theater = theater Then
                total += game.Data.SFTypeObj(tp).SupplyCarry * game.Data.SFObj(sfnr).Qty
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' The fuel the unit can carry: FuelCarry of its subformations.
    ''' </summary>
    Public Function UnitMaximumFuelReserve(ByVal unr As Integer) As Integer
        Dim i, sfnr, total As Integer

        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            total += game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).FuelCarry * game.Data.SFObj(sfnr).Qty
        Next
        Return total
    End Function

    ''' <summary>
    ''' The supply the unit asks for: what fills its Supply up to its turn's use plus its store
    ''' (UnitSupplyStore), and with fillStockpile also the room left in its stockpile
    ''' (GetMaxStockpile); with applyRequestPercent scaled by its SOSupReqPercent. DoSupplySystem
    ''' asks with the stockpile and puts into Supply what the need without it covers, the rest
    ''' into the stockpile.
    ''' </summary>
    Public Function UnitSupplyNeed(ByVal unr As Integer, ByVal applyRequestPercent As Boolean, ByVal fillStockpile As Boolean) As Integer
        Dim need, room As Integer

        need = UnitSupplyUse(unr, False, -1) + UnitSupplyStore(unr, -1) - game.Data.UnitObj(unr).Supply
        If need < 0 Then need = 0
        If fillStockpile Then
            room = GetMaxStockpile(unr) - game.Data.UnitObj(unr).StockpileCurrent
            If room > 0 Then need += room
        End If
        If applyRequestPercent Then need = CInt(need * game.Data.UnitObj(unr).SOSupReqPercent / 100)
        Return need
    End Function

    ''' <summary>
    ''' Fuel the unit would burn spending apCost action points: per subformation with FuelForMove,
    ''' FuelForMove per 10 AP (at least FuelForMove once it moves) times Qty under unit-based fuel
    ''' (RuleVar 435), halved in move mode 1; otherwise FuelForMove per 10 AP.
    ''' </summary>
    Public Function UnitFuelPrognosis(ByVal unr As Integer, ByVal apCost As Integer) As Integer
        Dim i, sfnr, tp, b, total As Integer

        If apCost <= 0 Or apCost >= 9999 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sfnr).Type
            If game.Data.SFTypeObj(tp).FuelForMove > 0 And game.Data.SFTypeObj(tp).FuelRegimeVar > -1 Then
                If game.Data.RuleVar(435) > 0 Then
                    b = CInt(Math.Ceiling(game.Data.SFTypeObj(tp).FuelForMove * apCost / 10))
                    If game.Data.SFTypeObj(tp).FuelForMove > b Then b = game.Data.SFTypeObj(tp).FuelForMove
                    b *= game.Data.SFObj(sfnr).Qty
                    If game.Data.UnitObj(unr).moveMode = 1 Then b = CInt(Math.Ceiling(b / 2))
                Else
                    b = CInt(game.Data.SFTypeObj(tp).FuelForMove * (apCost / 10))
                End If
                total += b
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Moves the winter stock (historical var 4501, Winter Preparedness Rules RuleVar 727) that
    ''' belongs to qty troops of type sftype from the source unit's formation to the target's, in
    ''' proportion to their share of the source formation's winter need.
    ''' </summary>
    Public Sub WinterStockTransfer(ByVal fromUnr As Integer, ByVal toUnr As Integer, ByVal sftype As Integer, ByVal qty As Integer)
        Dim hisFrom, hisTo, need, stock, moved As Integer

        If game.Data.RuleVar(727) < 1 Then Exit Sub
        If fromUnr < 0 Or toUnr < 0 Or sftype < 0 Then Exit Sub
        hisFrom = game.Data.UnitObj(fromUnr).Historical
        hisTo = game.Data.UnitObj(toUnr).Historical
        If hisFrom < 0 Or hisTo < 0 Or hisFrom = hisTo Then Exit Sub
        need = game.EventRelatedObj.ExecHardcodedDC_VRWeather_WinterStockNeed(fromUnr)
        stock = game.Data.HistoricalUnitObj(hisFrom).GiveHisVarValue(4501)
        If need < 1 Or stock < 1 Then Exit Sub
        moved = CInt(Math.Floor(stock * Math.Min(1, game.Data.SFTypeObj(sftype).manpower * qty / need)))
        If moved < 1 Then Exit Sub
        game.Data.HistoricalUnitObj(hisFrom).SetHisVarValue(4501, stock - moved)
        game.Data.HistoricalUnitObj(hisTo).SetHisVarValue(4501, game.Data.HistoricalUnitObj(hisTo).GiveHisVarValue(4501) + moved)
    End Sub

    '----------------------------------------------------------------------------------------------
    ' Recon, zones of control and ownership. A unit's recon (its recon points in all theaters,
    ' readiness weighted) reaches its own hex fully and hexes at distance 1 to 4 multiplied by
    ' RuleVar 11 to 14; the hex keeps the highest value per regime. Its ZOC (GetUnitZOC) is added
    ' to its own hex and, multiplied by RuleVar 21 to 24, to hexes at distance 1 to 4.
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Adds the recon and ZOC of the units on hex (x, y) to the map for regime reg: its own units,
    ''' and for recon also allied units when allies share recon (RuleVar 328).
    ''' </summary>
    Public Sub SetHexReconAndZOC(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer)
        Dim i, unr As Integer

        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            unr = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            If game.Data.UnitObj(unr).PreDef = -1 Then
                If game.Data.UnitObj(unr).Regime = reg Then
                    SetOnlyReconAround(x, y, map, reg, unr)
                    SetOnlyZOCAround(x, y, map, reg, unr)
                ElseIf IsAlliedOrSelf(reg, game.Data.UnitObj(unr).Regime, True) Then
                    SetOnlyReconAround(x, y, map, reg, unr)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Spreads the recon of unit unr, standing on (x, y), over the hexes around it for regime
    ''' reg. A hex keeps the highest recon it gets; hexes reaching the minimum (RuleVar 8) are
    ''' marked seen, with their landscape, sprite and owner remembered.
    ''' </summary>
    Public Sub SetOnlyReconAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer, ByVal unr As Integer)
        Dim recon, d, tx, ty, rx, value As Integer

        If reg < 0 Or unr < 0 Or x < 0 Then Exit Sub
        recon = GetUnitRecon(unr, 0, True) + GetUnitRecon(unr, 1, True) + GetUnitRecon(unr, 2, True)
        For tx = x - 4 To x + 4
            For ty = y - 4 To y + 4
                rx = tx
                If game.Data.MapObj(map).MapLoop Then
                    If rx < 0 Then rx += game.Data.MapObj(map).MapWidth + 1
                    If rx > game.Data.MapObj(map).MapWidth Then rx -= game.Data.MapObj(map).MapWidth + 1
                End If
                If rx >= 0 And ty >= 0 And rx <= game.Data.MapObj(map).MapWidth And ty <= game.Data.MapObj(map).MapHeight Then
                    d = Distance(x, y, map, rx, ty, map, 4)
                    If d <= 4 Then
                        If d = 0 Then
                            value = recon
                        Else
                            value = CInt(recon * game.Data.RuleVar(10 + d))
                        End If
                        If value > game.Data.MapObj(map).HexObj(rx, ty).ReconPts(reg) Then
                            game.Data.MapObj(map).HexObj(rx, ty).ReconPts(reg) = value
                        End If
                        If game.Data.MapObj(map).HexObj(rx, ty).ReconPts(reg) >= Math.Max(1, game.Data.RuleVar(8)) Then
                            game.Data.MapObj(map).HexObj(rx, ty)(reg) = 1
                            game.Data.MapObj(map).HexObj(rx, ty).LastLT(reg) = game.Data.MapObj(map).HexObj(rx, ty).LandscapeType
                            game.Data.MapObj(map).HexObj(rx, ty).LastSpr(reg) = game.Data.MapObj(map).HexObj(rx, ty).SpriteNr
                            game.Data.MapObj(map).HexObj(rx, ty).LastReg(reg) = game.Data.MapObj(map).HexObj(rx, ty).Regime
                            game.Data.MapObj(map).CanSee = True
                        End If
                        If reg = game.Data.Turn Then
                            If game.Data.MapObj(map).HexObj(rx, ty).ReconPts(reg) > game.Data.MapObj(map).HexObj(rx, ty).MaxRecon Then
                                game.Data.MapObj(map).HexObj(rx, ty).MaxRecon = game.Data.MapObj(map).HexObj(rx, ty).ReconPts(reg)
                            End If
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds the ZOC of unit unr, standing on (x, y), to the hexes around it for regime reg.
    ''' </summary>
    Public Sub SetOnlyZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer, ByVal unr As Integer)
        If reg < 0 Or unr < 0 Or x < 0 Then Exit Sub
        RemoveZOCPts(x, y, map, -GetUnitZOC(unr), reg)
    End Sub

    ''' <summary>
    ''' Takes zoc points of regime reg away around (x, y) the way a unit with that ZOC spread them
    ''' (a negative zoc adds them). ZocPts never drop below 0.
    ''' </summary>
    Public Sub RemoveZOCPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal zoc As Integer, ByVal reg As Integer)
        Dim d, tx, ty, rx, value As Integer

        If reg < 0 Or x < 0 Or zoc = 0 Then Exit Sub
        For tx = x - 4 To x + 4
            For ty = y - 4 To y + 4
                rx = tx
                If game.Data.MapObj(map).MapLoop Then
                    If rx < 0 Then rx += game.Data.MapObj(map).MapWidth + 1
                    If rx > game.Data.MapObj(map).MapWidth Then rx -= game.Data.MapObj(map).MapWidth + 1
                End If
                If rx >= 0 And ty >= 0 And rx <= game.Data.MapObj(map).MapWidth And ty <= game.Data.MapObj(map).MapHeight Then
                    d = Distance(x, y, map, rx, ty, map, 4)
                    If d <= 4 Then
                        If d = 0 Then
                            value = zoc
                        Else
                            value = CInt(zoc * game.Data.RuleVar(20 + d))
                        End If
                        game.Data.MapObj(map).HexObj(rx, ty).ZocPts(reg) -= value
                        If game.Data.MapObj(map).HexObj(rx, ty).ZocPts(reg) < 0 Then game.Data.MapObj(map).HexObj(rx, ty).ZocPts(reg) = 0
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Works out recon and ZOC of regime reg afresh for the hexes within 4 of (x, y): they are
    ''' cleared and every unit of reg (and, for recon, of allies sharing recon) within 8 hexes adds
    ''' its share again; own hexes and their neighbours get at least the free recon (RuleVar 8).
    ''' </summary>
    Public Sub SetHexReconAndZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer)
        Dim tx, ty, rx, u, dir As Integer
        Dim keepRecon(,) As Integer
        Dim tcoord As Coordinate

        If reg < 0 Or x < 0 Then Exit Sub
        ReDim keepRecon(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
        For tx = x - 4 To x + 4
            For ty = y - 4 To y + 4
                rx = tx
                If game.Data.MapObj(map).MapLoop Then
                    If rx < 0 Then rx += game.Data.MapObj(map).MapWidth + 1
                    If rx > game.Data.MapObj(map).MapWidth Then rx -= game.Data.MapObj(map).MapWidth + 1
                End If
                If rx >= 0 And ty >= 0 And rx <= game.Data.MapObj(map).MapWidth And ty <= game.Data.MapObj(map).MapHeight Then
                    If Distance(x, y, map, rx, ty, map, 4) <= 4 Then
                        game.Data.MapObj(map).HexObj(rx, ty).ReconPts(reg) = 0
                        game.Data.MapObj(map).HexObj(rx, ty).ZocPts(reg) = 0
                    End If
                End If
            Next
        Next
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Map = map Then
                If Distance(x, y, map, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map, 8) <= 8 Then
                    If game.Data.UnitObj(u).Regime = reg Then
                        SetOnlyReconAround(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map, reg, u)
                        SetOnlyZOCAround(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map, reg, u)
                    ElseIf IsAlliedOrSelf(reg, game.Data.UnitObj(u).Regime, True) Then
                        SetOnlyReconAround(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map, reg, u)
                    End If
                End If
            End If
        Next
        For tx = x - 5 To x + 5
            For ty = y - 5 To y + 5
                rx = tx
                If game.Data.MapObj(map).MapLoop Then
                    If rx < 0 Then rx += game.Data.MapObj(map).MapWidth + 1
                    If rx > game.Data.MapObj(map).MapWidth Then rx -= game.Data.MapObj(map).MapWidth + 1
                End If
                If rx >= 0 And ty >= 0 And rx <= game.Data.MapObj(map).MapWidth And ty <= game.Data.MapObj(map).MapHeight Then
                    If IsAlliedOrSelf(reg, game.Data.MapObj(map).HexObj(rx, ty).Regime, True) Then
                        For dir = 0 To 6
                            If dir = 0 Then
                                tcoord.x = rx
                                tcoord.y = ty
                                tcoord.onmap = True
                            Else
                                tcoord = HexNeighbour(rx, ty, map, dir)
                            End If
                            If tcoord.onmap Then
                                If Distance(x, y, map, tcoord.x, tcoord.y, map, 4) <= 4 Then
                                    If game.Data.RuleVar(8) > game.Data.MapObj(map).HexObj(tcoord.x, tcoord.y).ReconPts(reg) Then
                                        game.Data.MapObj(map).HexObj(tcoord.x, tcoord.y).ReconPts(reg) = CInt(game.Data.RuleVar(8))
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Moves the recon and ZOC of unit unr from its old hex (ox, oy, omap; ox -1 for none) to its
    ''' new one (nx, ny, nmap; nx -1 for none). It is called while the unit still stands on the old
    ''' hex. withConquest lets the ZOC take hexes around the new hex (DoZOCConquest); withRecon
    ''' also spreads the unit's recon at the new hex; updateSpotted refreshes which enemy units
    ''' regime reg has spotted around it. extraRange widens the conquest check.
    ''' </summary>
    Public Sub SetHexReconAndZOCUnitMoves(ByVal ox As Integer, ByVal oy As Integer, ByVal omap As Integer, ByVal nx As Integer, ByVal ny As Integer, ByVal nmap As Integer, ByVal reg As Integer, ByVal unr As Integer, ByVal withConquest As Boolean, Optional ByVal updateSpotted As Boolean = False, Optional ByVal withRecon As Boolean = True, Optional ByVal extraRange As Integer = 0)
        Dim zoc, tx, ty, rx, u, range As Integer

        If unr < 0 Or reg < 0 Then Exit Sub
        zoc = GetUnitZOC(unr)
        If ox > -1 And omap > -1 Then RemoveZOCPts(ox, oy, omap, zoc, reg)
        If nx < 0 Or nmap < 0 Then Exit Sub
        RemoveZOCPts(nx, ny, nmap, -zoc, reg)
        If withRecon Then SetOnlyReconAround(nx, ny, nmap, reg, unr)
        If withConquest Then
            range = 1 + extraRange
            For tx = nx - range To nx + range
                For ty = ny - range To ny + range
                    rx = tx
                    If game.Data.MapObj(nmap).MapLoop Then
                        If rx < 0 Then rx += game.Data.MapObj(nmap).MapWidth + 1
                        If rx > game.Data.MapObj(nmap).MapWidth Then rx -= game.Data.MapObj(nmap).MapWidth + 1
                    End If
                    If rx >= 0 And ty >= 0 And rx <= game.Data.MapObj(nmap).MapWidth And ty <= game.Data.MapObj(nmap).MapHeight Then
                        If Distance(nx, ny, nmap, rx, ty, nmap, range) <= range Then DoZOCConquest(rx, ty, nmap, reg, -1, -1, -1)
                    End If
                Next
            Next
        End If
        If updateSpotted Then
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Map = nmap And game.Data.UnitObj(u).Regime <> reg Then
                    If Distance(nx, ny, nmap, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, nmap, 4) <= 4 Then
                        If CanWeSeeUnit(u, reg, -1, -1) > 0 Then
                            game.Data.UnitObj(u).Spotted = True
                            If GetReconMinusHide(u, reg, False).x >= 2 Then game.Data.UnitObj(u).Identified = True
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lets regime reg take hex (x, y) by its zone of control: the hex must be unowned (needing
    ''' RuleVar 10 ZOC) or owned by a regime reg is at war with (needing RuleVar 9), hold no units
    ''' of another regime and no location when RuleVar 901 forbids that, and reg's ZOC must be at
    ''' least RuleVar 40 times the ZOC of every regime hostile to it there. The hex then goes to
    ''' reg (or its uber regime). fromX, fromY and fromMap (-1 for none) name the hex the push
    ''' comes from, which must be reg's own.
    ''' </summary>
    Public Sub DoZOCConquest(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal fromMap As Integer)
        Dim owner, need, r, i, newOwner As Integer

        If reg < 0 Or reg > game.Data.RegimeCounter Then Exit Sub
        If game.Data.RegimeObj(reg).Sleep Then Exit Sub
        owner = game.Data.MapObj(map).HexObj(x, y).Regime
        If owner = reg Then Exit Sub
        If IsHexSea(x, y, map) Then Exit Sub
        If owner = -1 Then
            need = CInt(game.Data.RuleVar(10))
        ElseIf IsHostileNotSelf(reg, owner) Then
            need = CInt(game.Data.RuleVar(9))
        Else
            Exit Sub
        End If
        If need < 1 Then need = 1
        If game.Data.MapObj(map).HexObj(x, y).ZocPts(reg) < need Then Exit Sub
        If fromX > -1 And fromMap > -1 Then
            If game.Data.MapObj(fromMap).HexObj(fromX, fromY).Regime <> reg Then Exit Sub
        End If
        If game.Data.MapObj(map).HexObj(x, y).Location > -1 And game.Data.RuleVar(901) > 0 Then Exit Sub
        If game.Data.RuleVar(901) >= 2 And HasHexRoad(x, y, map) Then Exit Sub
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            If game.Data.UnitObj(game.Data.MapObj(map).HexObj(x, y).UnitList(i)).Regime <> reg Then Exit Sub
        Next
        For r = 0 To game.Data.RegimeCounter
            If IsHostileNotSelf(reg, r) Then
                If game.Data.MapObj(map).HexObj(x, y).ZocPts(reg) < game.Data.RuleVar(40) * game.Data.MapObj(map).HexObj(x, y).ZocPts(r) Then Exit Sub
            End If
        Next
        newOwner = reg
        If game.Data.RegimeObj(reg).UberRegime > -1 Then newOwner = game.Data.RegimeObj(reg).UberRegime
        UnitCausesHexOwnershipChange(newOwner, x, y, fromX, fromY, False, True)
        If owner > -1 Then game.Data.MapObj(map).HexObj(x, y).LastReg(owner) = owner
        game.Data.MapObj(map).HexObj(x, y).Regime = newOwner
    End Sub

    ''' <summary>
    ''' What follows when regime reg takes hex (x, y), called around the change of owner. Supply
    ''' bases lose all but their capture share (RuleVar 463) of supply and fuel when the supply
    ''' base system is on (RuleVar 462); traffic the old owner left is cleared; with moveShips,
    ''' naval units of regimes hostile to reg leave the hex for a free neighbouring sea hex.
    ''' fromX and fromY name the hex the taking came from. With zoneChange the hex moves into the
    ''' zone of hex fromX, fromY (its "Zones" hex variable of SE_Data takes that hex's value) and
    ''' its block marker is cleared.
    ''' </summary>
    Public Sub UnitCausesHexOwnershipChange(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal zoneChange As Boolean, ByVal moveShips As Boolean)
        Dim loc, i, unr, dir, oldOwner, zones As Integer
        Dim tcoord As Coordinate
        Dim moved As Boolean

        oldOwner = game.Data.MapObj(0).HexObj(x, y).Regime
        loc = game.Data.MapObj(0).HexObj(x, y).Location
        If loc > -1 And game.Data.RuleVar(462) > 0 Then
            If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).isSupplyBase Then
                game.Data.LocObj(loc).supply = CInt(game.Data.LocObj(loc).supply * game.Data.RuleVar(463) / 100)
                game.Data.LocObj(loc).fuel = CInt(game.Data.LocObj(loc).fuel * game.Data.RuleVar(463) / 100)
            End If
        End If
        If oldOwner > -1 And oldOwner <> reg Then
            If Not IsNothing(game.Data.RegimeObj(oldOwner).Trafic) Then
                If Not IsNothing(game.Data.RegimeObj(oldOwner).Trafic(0)) Then game.Data.RegimeObj(oldOwner).Trafic(0).Value(x, y) = 0
            End If
        End If
        If zoneChange Then
            game.Data.MapObj(0).HexObj(x, y).FuzzyBlock = 0
            zones = game.Data.FindLibVar("Zones", "SE_Data")
            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(zones, game.Data.MapObj(0).HexObj(fromX, fromY).GetHexLibVarValue(zones))
        End If
        If moveShips Then
            For i = game.Data.MapObj(0).HexObj(x, y).UnitCounter To 0 Step -1
                unr = game.Data.MapObj(0).HexObj(x, y).UnitList(i)
                If IsHostileNotSelf(reg, game.Data.UnitObj(unr).Regime) And HasUnitNavySF(unr) And game.Data.UnitObj(unr).OnBoard = -1 Then
                    moved = False
                    For dir = 1 To 6
                        tcoord = HexNeighbour(x, y, 0, dir)
                        If tcoord.onmap And moved = False Then
                            If IsHexSea(tcoord.x, tcoord.y, 0) And game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).UnitCounter < 15 Then
                                If VisibleEnemyUnitsInHex(tcoord.x, tcoord.y, 0, game.Data.UnitObj(unr).Regime, True, False, False) = False Then
                                    game.Data.MapObj(0).HexObj(x, y).RemoveUnitFromList(unr)
                                    game.Data.UnitObj(unr).X = tcoord.x
                                    game.Data.UnitObj(unr).Y = tcoord.y
                                    game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).AddUnitToList(unr)
                                    moved = True
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' How well regime reg sees unit unr: 3 for its own units, before round 1 or without fog of
    ''' war, else the recon level of GetReconMinusHide (0 unseen, 1 seen, 2 partly, 3 fully known).
    ''' A unit carried by another is looked for at its carrier. x and y (-1 for the unit's own
    ''' position) name where it is looked for; off the map it is not seen.
    ''' </summary>
    Public Function CanWeSeeUnit(ByVal unr As Integer, ByVal reg As Integer, Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1) As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        If game.Data.UnitObj(unr).Regime = reg Then Return 3
        If x = -1 Then
            x = game.Data.UnitObj(unr).X
            If game.Data.UnitObj(unr).OnBoard > -1 Then x = game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).X
        End If
        If x < 0 Then Return 0
        If game.Data.Round < 1 Or game.Data.FOWOn = False Then Return 3
        If reg < 0 Then Return 0
        Return GetReconMinusHide(unr, reg, False).x
    End Function

    ''' <summary>
    ''' True when hex (x, y) holds units that block regime reg: units of regimes at war with it,
    ''' with alsoNeutral also of regimes at peace (anything not allied). With evenUnseen every such
    ''' unit counts, else only units reg can see; withoutAirOnly leaves out units that only have air
    ''' subformations.
    ''' </summary>
    Public Function VisibleEnemyUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer, ByVal evenUnseen As Boolean, ByVal alsoNeutral As Boolean, ByVal withoutAirOnly As Boolean) As Boolean
        Dim i, unr, ureg As Integer

        If x < 0 Or y < 0 Then Return False
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            unr = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            ureg = game.Data.UnitObj(unr).Regime
            If ureg <> reg And ureg > -1 Then
                If IsHostileNotSelf(reg, ureg) Or (alsoNeutral And IsAlliedOrSelf(reg, ureg, False) = False) Then
                    If evenUnseen Or CanWeSeeUnit(unr, reg, -1, -1) > 0 Then
                        If withoutAirOnly = False Or HasUnitlandSF(unr) Or HasUnitNavySF(unr) Then Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' As VisibleEnemyUnitsInHex for the hex itself and its six neighbours.
    ''' </summary>
    Public Function VisibleEnemyUnitsInOrAroundHEx(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer, ByVal evenUnseen As Boolean, ByVal alsoNeutral As Boolean, ByVal withoutAirOnly As Boolean) As Boolean
        Dim dir As Integer
        Dim tcoord As Coordinate

        If VisibleEnemyUnitsInHex(x, y, map, reg, evenUnseen, alsoNeutral, withoutAirOnly) Then Return True
        For dir = 1 To 6
            tcoord = HexNeighbour(x, y, map, dir)
            If tcoord.onmap Then
                If VisibleEnemyUnitsInHex(tcoord.x, tcoord.y, map, reg, evenUnseen, alsoNeutral, withoutAirOnly) Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when unit unr at (x, y) draws intercept fire (RuleVar 428): some unit gives intercept
    ''' fire there (GetInterceptFireUnits, no further than maxDist). With dynamic intercept values
    ''' (RuleVar 485) each firing unit fires at most that many times a turn, counted in
    ''' InterceptFireCache.
    ''' </summary>
    Public Function CheckIfIntercepted(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal maxDist As Integer = 9999) As Boolean
        Dim ul As UnitList
        Dim i, nr As Integer
        Dim intercepted As Boolean

        If game.Data.RuleVar(428) < 1 Then Return False
        ul = GetInterceptFireUnits(unr, x, y, maxDist)
        For i = 0 To ul.counter
            If game.Data.RuleVar(EventRelatedClass.eInt.DynamicInterceptValues) > 0 Then
                nr = InterceptFireCache.FindNr(ul.unr(i))
                If nr = -1 Then
                    InterceptFireCache.Add(ul.unr(i), 1, 0, 0, 0, 0, 0, True, False)
                    intercepted = True
                ElseIf InterceptFireCache.Weight(nr) < game.Data.RuleVar(EventRelatedClass.eInt.DynamicInterceptValues) Then
                    InterceptFireCache.Weight(nr) += 1
                    intercepted = True
                End If
            Else
                intercepted = True
            End If
        Next
        Return intercepted
    End Function

    ''' <summary>
    ''' Starts a new turn of intercept fire: units of regimes other than reg may fire again.
    ''' </summary>
    Public Sub ResetInterceptFireCache(ByVal reg As Integer)
        Dim i As Integer

        For i = InterceptFireCache.Counter To 0 Step -1
            If InterceptFireCache.Id(i) > game.Data.UnitCounter Then
                InterceptFireCache.RemoveNr(i)
            ElseIf game.Data.UnitObj(InterceptFireCache.Id(i)).Regime <> reg Then
                InterceptFireCache.RemoveNr(i)
            End If
        Next
    End Sub

    '----------------------------------------------------------------------------------------------
    ' Movement costs and move predictions. A step from hex A into its neighbour B across side d
    ' costs B's landscape MoveCost for the move type, lowered to the road's MoveCostOverrule when
    ' A has a road on side d (at least 1), plus the river's MovePenalty when A has an unbridged
    ' river on side d (a road over a river counts as a bridge under RuleVar 452). The predictions
    ' leave the cheapest cost from the start in EditObj.TempValue(map) (9999 where not reached)
    ' and the hex each route came from in EditObj.TempCameFrom(map) (onmap False at the start);
    ' data1 of a came-from marks an air leg.
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' The AP cost (x of the result; 9999 when the step is impossible) for regime regnr to step
    ''' with move type moveType in theater (0 land, 1 sea, 2 air, 99 supply) from (fromX, fromY)
    ''' into the neighbouring hex (toX, toY). y is 1 when the step runs on a road. zocPenalty
    ''' adds RuleVar 323 (double across a river) for entering a hex in hostile ZOC; portsOnly lets
    ''' a move between land and sea happen only at a port; noRoads ignores roads; moveRedux lowers
    ''' the cost by that percentage; costMultiplier scales it; extraRoadCost (-1 none) is added to
    ''' road steps. The hex's APPenalty for the regime is added. origX and origY (the start of the
    ''' whole move) and the remaining options are accepted for the prediction's sake and do not
    ''' change a single step.
    ''' </summary>
    Public Function MoveApCostPreview2(ByVal origX As Integer, ByVal origY As Integer, ByVal regnr As Integer, ByVal moveType As Integer, ByVal theater As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal fromMap As Integer, ByVal toX As Integer, ByVal toY As Integer, ByVal toMap As Integer, ByVal zocPenalty As Boolean, ByVal portsOnly As Boolean, ByVal usePreview As Boolean, ByVal b15 As Boolean, ByVal b16 As Boolean, ByVal noRoads As Boolean, ByVal b18 As Boolean, ByVal b19 As Boolean, ByVal b20 As Boolean, ByVal moveRedux As Integer, ByVal b22 As Boolean, ByVal b23 As Boolean, ByVal b24 As Boolean, ByVal b25 As Boolean, ByVal landscapeNr As Integer, ByVal i27 As Integer, ByVal category As Integer, ByVal qty As Integer, ByVal i30 As Integer, ByVal i31 As Integer, ByVal b32 As Boolean, ByVal b33 As Boolean, ByVal b34 As Boolean, ByVal b35 As Boolean, ByVal i36 As Integer, ByVal costMultiplier As Single, ByVal i38 As Integer, ByVal i39 As Integer, ByVal extraRoadCost As Integer) As Coordinate
        Dim result As New Coordinate
        Dim side, cost, roadCost, lt, road, river, r As Integer
        Dim fromSea, toSea, onRoad, bridged, inZoc As Boolean

        result.x = 9999
        result.y = 0
        result.map = toMap
        result.onmap = False
        If moveType < 0 Or moveType > 99 Then Return result
        If toX < 0 Or toY < 0 Or toMap < 0 Then Return result
        side = HexFacing(fromX, fromY, fromMap, toX, toY, toMap) - 1
        If side < 0 Then Return result
        lt = game.Data.MapObj(toMap).HexObj(toX, toY).LandscapeType
        cost = game.Data.LandscapeTypeObj(lt).MoveCost(moveType)
        road = game.Data.MapObj(fromMap).HexObj(fromX, fromY).RoadType(side)
        river = game.Data.MapObj(fromMap).HexObj(fromX, fromY).RiverType(side)
        If road > -1 And noRoads = False And theater <> 1 And theater <> 2 Then
            roadCost = game.Data.RoadTypeObj(road).MoveCostOverrule(moveType)
            If roadCost < cost Then
                cost = Math.Max(1, roadCost)
                onRoad = True
            End If
        End If
        If cost >= 9999 Then Return result
        bridged = game.Data.MapObj(fromMap).HexObj(fromX, fromY).Bridge(side)
        If road > -1 And game.Data.RuleVar(452) > 0 Then bridged = True
        If river > -1 And bridged = False And theater <> 2 Then
            cost += game.Data.RiverTypeObj(river).MovePenalty(moveType)
        End If
        If portsOnly And theater <> 2 Then
            fromSea = IsHexSea(fromX, fromY, fromMap)
            toSea = IsHexSea(toX, toY, toMap)
            If fromSea = False And toSea = True And IsHexPort(fromX, fromY, fromMap) = False Then Return result
            If fromSea = True And toSea = False And IsHexPort(toX, toY, toMap) = False Then Return result
        End If
        If onRoad And extraRoadCost > 0 Then cost += extraRoadCost
        If moveRedux <> 0 Then cost = CInt(Math.Ceiling(cost * (100 - moveRedux) / 100))
        If costMultiplier > 0 And costMultiplier <> 1 Then cost = CInt(Math.Ceiling(cost * costMultiplier))
        If zocPenalty And regnr > -1 And game.Data.RuleVar(323) > 0 Then
            For r = 0 To game.Data.RegimeCounter
                If IsHostileNotSelf(regnr, r) Then
                    If game.Data.MapObj(toMap).HexObj(toX, toY).ZocPts(r) > 0 Then inZoc = True
                End If
            Next
            If inZoc Then
                If river > -1 And bridged = False Then
                    cost += CInt(2 * game.Data.RuleVar(323))
                Else
                    cost += CInt(game.Data.RuleVar(323))
                End If
            End If
        End If
        If regnr > -1 Then cost += game.Data.MapObj(toMap).HexObj(toX, toY).APPenalty(regnr)
        If cost < 1 Then cost = 1
        If cost >= 9999 Then Return result
        result.x = cost
        If onRoad Then result.y = 1
        result.onmap = True
        Return result
    End Function

    ''' <summary>
    ''' Move prediction for regime regnr with move type moveType in theater (0 land, 1 sea, 2 air,
    ''' 99 supply) from hex (x, y, map), up to maxAP action points. See
    ''' MakeMovePrediction2_multiStart for the options.
    ''' </summary>
    Public Function MakeMovePrediction2(ByVal regnr As Integer, ByVal moveType As Integer, ByVal theater As Integer, ByVal maxAP As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal zocBlocks As Boolean, ByVal friendlyOnly As Boolean, ByVal portsOnly As Boolean, ByVal enemyUnitsBlock As Boolean, Optional ByVal usePreview As Boolean = False, Optional ByVal b13 As Boolean = False, Optional ByVal b14 As Boolean = False, Optional ByVal noRoads As Boolean = False, Optional ByVal b16 As Boolean = False, Optional ByVal b17 As Boolean = False, Optional ByVal b18 As Boolean = False, Optional ByVal moveRedux As Integer = 0, Optional ByVal prognosis As Boolean = False, Optional ByVal b21 As Boolean = False, Optional ByVal b22 As Boolean = False, Optional ByVal b23 As Boolean = False, Optional ByVal landscapeNr As Integer = -1, Optional ByVal targetX As Integer = -1, Optional ByVal targetY As Integer = -1, Optional ByVal targetMap As Integer = -1, Optional ByVal i28 As Integer = 0, Optional ByVal maxDistance As Integer = 9999, Optional ByVal category As Integer = -1, Optional ByVal qty As Integer = 0, Optional ByVal b32 As Boolean = False, Optional ByVal b33 As Boolean = False, Optional ByVal b34 As Boolean = False, Optional ByVal b35 As Boolean = False, Optional ByVal b36 As Boolean = False, Optional ByVal logStyle As Integer = 0, Optional ByVal costMultiplier As Single = 1.0F, Optional ByVal i39 As Integer = 0, Optional ByVal i40 As Integer = 0, Optional ByVal b41 As Boolean = False, Optional ByVal i42 As Integer = 0, Optional ByVal extraRoadCost As Integer = -1) As CoordList
        Return MakeMovePrediction2_multiStart(Nothing, regnr, moveType, theater, maxAP, x, y, map, zocBlocks, friendlyOnly, portsOnly, enemyUnitsBlock, usePreview, b13, b14, noRoads, b16, b17, b18, moveRedux, prognosis, b21, b22, b23, landscapeNr, targetX, targetY, targetMap, i28, maxDistance, category, qty, b32, b33, b34, b35, b36, logStyle, costMultiplier, i39, i40, b41, i42, extraRoadCost)
    End Function

    ''' <summary>
    ''' The cheapest costs for regime regnr to reach every hex from the hexes of startList (or from
    ''' (x, y, map) when startList is Nothing or empty), up to maxAP and maxDistance hex steps,
    ''' with each step costed by MoveApCostPreview2. zocBlocks: a hex in ZOC of a hostile regime
    ''' that is not the regime's (or an ally's) can be entered but not passed; friendlyOnly: only
    ''' own and allied hexes (and unowned sea) are entered, and with fuzzy ownership (RuleVar 455) no
    ''' hex marked FuzzyBlock 1 by the path checks; enemyUnitsBlock: hexes with units of
    ''' regimes at war are not entered; prognosis: a future look, so enemy units block nothing.
    ''' With a target the search stops once the target is settled. Returns the reached hexes, the
    ''' first start first, with their cost in data1. The remaining options are passed on to
    ''' MoveApCostPreview2 or kept for the callers' sake.
    ''' </summary>
    Public Function MakeMovePrediction2_multiStart(ByVal startList As CoordList, ByVal regnr As Integer, ByVal moveType As Integer, ByVal theater As Integer, ByVal maxAP As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal zocBlocks As Boolean, ByVal friendlyOnly As Boolean, ByVal portsOnly As Boolean, ByVal enemyUnitsBlock As Boolean, Optional ByVal usePreview As Boolean = False, Optional ByVal b13 As Boolean = False, Optional ByVal b14 As Boolean = False, Optional ByVal noRoads As Boolean = False, Optional ByVal b16 As Boolean = False, Optional ByVal b17 As Boolean = False, Optional ByVal b18 As Boolean = False, Optional ByVal moveRedux As Integer = 0, Optional ByVal prognosis As Boolean = False, Optional ByVal b21 As Boolean = False, Optional ByVal b22 As Boolean = False, Optional ByVal b23 As Boolean = False, Optional ByVal landscapeNr As Integer = -1, Optional ByVal targetX As Integer = -1, Optional ByVal targetY As Integer = -1, Optional ByVal targetMap As Integer = -1, Optional ByVal i28 As Integer = 0, Optional ByVal maxDistance As Integer = 9999, Optional ByVal category As Integer = -1, Optional ByVal qty As Integer = 0, Optional ByVal b32 As Boolean = False, Optional ByVal b33 As Boolean = False, Optional ByVal b34 As Boolean = False, Optional ByVal b35 As Boolean = False, Optional ByVal b36 As Boolean = False, Optional ByVal logStyle As Integer = 0, Optional ByVal costMultiplier As Single = 1.0F, Optional ByVal i39 As Integer = 0, Optional ByVal i40 As Integer = 0, Optional ByVal b41 As Boolean = False, Optional ByVal i42 As Integer = 0, Optional ByVal extraRoadCost As Integer = -1) As CoordList
        Dim result As New CoordList
        Dim steps(,) As Integer
        Dim done(,) As Boolean
        Dim heapX(), heapY(), heapC() As Integer
        Dim heapCount, i, parent, child, tx, ty, tc, cx, cy, cc, dir, newCost, hexReg, r As Integer
        Dim ncoord As Coordinate
        Dim stepCost As Coordinate
        Dim enter, passOn As Boolean

        RedimTempValue(9999)
        RedimTempCameFrom()
        If map < 0 Or map > game.Data.MapCounter Then map = 0
        ReDim steps(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
        ReDim done(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
        ReDim heapX(100)
        ReDim heapY(100)
        ReDim heapC(100)
        heapCount = 0
        If IsNothing(startList) Then
            startList = New CoordList
        End If
        If startList.counter = -1 And x > -1 Then startList.AddCoord(x, y, map)
        For i = 0 To startList.counter
            tx = startList.coord(i).x
            ty = startList.coord(i).y
            If tx >= 0 And ty >= 0 And tx <= game.Data.MapObj(map).MapWidth And ty <= game.Data.MapObj(map).MapHeight Then
                If game.EditObj.TempValue(map).Value(tx, ty) > 0 Then
                    game.EditObj.TempValue(map).Value(tx, ty) = 0
                    HeapPush(heapX, heapY, heapC, heapCount, tx, ty, 0)
                End If
            End If
        Next

        Do While heapCount > 0
            ' Take the cheapest open hex off the heap.
            cx = heapX(0)
            cy = heapY(0)
            cc = heapC(0)
            heapCount -= 1
            tx = heapX(heapCount)
            ty = heapY(heapCount)
            tc = heapC(heapCount)
            parent = 0
            Do
                child = parent * 2 + 1
                If child >= heapCount Then Exit Do
                If child + 1 < heapCount Then
                    If heapC(child + 1) < heapC(child) Then child += 1
                End If
                If heapC(child) >= tc Then Exit Do
                heapX(parent) = heapX(child)
                heapY(parent) = heapY(child)
                heapC(parent) = heapC(child)
                parent = child
            Loop
            If heapCount > 0 Then
                heapX(parent) = tx
                heapY(parent) = ty
                heapC(parent) = tc
            End If
            If done(cx, cy) = False And cc = game.EditObj.TempValue(map).Value(cx, cy) Then
                done(cx, cy) = True
                result.AddCoord(cx, cy, map, cc, steps(cx, cy))
                If cx = targetX And cy = targetY And (targetMap = -1 Or targetMap = map) Then Exit Do

                ' A hex in hostile ZOC that is not the regime's own is a dead end for zocBlocks.
                passOn = True
                If zocBlocks And cc > 0 And regnr > -1 Then
                    If IsAlliedOrSelf(regnr, game.Data.MapObj(map).HexObj(cx, cy).Regime, False) = False Then
                        For r = 0 To game.Data.RegimeCounter
                            If IsHostileNotSelf(regnr, r) Then
                                If game.Data.MapObj(map).HexObj(cx, cy).ZocPts(r) > 0 Then passOn = False
                            End If
                        Next
                    End If
                End If
                If steps(cx, cy) >= maxDistance Then passOn = False

                If passOn Then
                    For dir = 1 To 6
                        ncoord = HexNeighbour(cx, cy, map, dir)
                        If ncoord.onmap Then
                            If done(ncoord.x, ncoord.y) = False Then
                                enter = True
                                hexReg = game.Data.MapObj(map).HexObj(ncoord.x, ncoord.y).Regime
                                If friendlyOnly And regnr > -1 Then
                                    If IsAlliedOrSelf(regnr, hexReg, False) = False Then
                                        If Not (hexReg = -1 And IsHexSea(ncoord.x, ncoord.y, map)) Then enter = False
                                    End If
                                    If game.Data.RuleVar(455) > 0 And game.Data.MapObj(map).HexObj(ncoord.x, ncoord.y).FuzzyBlock = 1 Then enter = False
                                End If
                                If enter And enemyUnitsBlock And prognosis = False And regnr > -1 Then
                                    If VisibleEnemyUnitsInHex(ncoord.x, ncoord.y, map, regnr, True, False, False) Then enter = False
                                End If
                                If enter Then
                                    stepCost = MoveApCostPreview2(x, y, regnr, moveType, theater, cx, cy, map, ncoord.x, ncoord.y, map, zocBlocks, portsOnly, usePreview, b13, b14, noRoads, b16, b17, b18, moveRedux, prognosis, b21, b22, b23, landscapeNr, i28, category, qty, 0, -1, b33, b34, b35, b36, logStyle, costMultiplier, i39, i40, extraRoadCost)
                                    If stepCost.onmap Then
                                        newCost = cc + stepCost.x
                                        If newCost <= maxAP And newCost < game.EditObj.TempValue(map).Value(ncoord.x, ncoord.y) Then
                                            game.EditObj.TempValue(map).Value(ncoord.x, ncoord.y) = newCost
                                            game.EditObj.TempCameFrom(map).Value(ncoord.x, ncoord.y).x = cx
                                            game.EditObj.TempCameFrom(map).Value(ncoord.x, ncoord.y).y = cy
                                            game.EditObj.TempCameFrom(map).Value(ncoord.x, ncoord.y).map = map
                                            game.EditObj.TempCameFrom(map).Value(ncoord.x, ncoord.y).onmap = True
                                            game.EditObj.TempCameFrom(map).Value(ncoord.x, ncoord.y).data1 = 0
                                            steps(ncoord.x, ncoord.y) = steps(cx, cy) + 1
                                            HeapPush(heapX, heapY, heapC, heapCount, ncoord.x, ncoord.y, newCost)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Puts hex (x, y) with cost c on the open heap of MakeMovePrediction2_multiStart, which keeps
    ''' its lowest cost at index 0; the arrays grow by 100 when full.
    ''' </summary>
    Private Sub HeapPush(ByRef heapX() As Integer, ByRef heapY() As Integer, ByRef heapC() As Integer, ByRef heapCount As Integer, ByVal x As Integer, ByVal y As Integer, ByVal c As Integer)
        Dim parent, child As Integer

        If heapCount > heapX.GetUpperBound(0) Then
            ReDim Preserve heapX(heapCount + 100)
            ReDim Preserve heapY(heapCount + 100)
            ReDim Preserve heapC(heapCount + 100)
        End If
        child = heapCount
        heapCount += 1
        Do While child > 0
            parent = (child - 1) \ 2
            If heapC(parent) <= c Then Exit Do
            heapX(child) = heapX(parent)
            heapY(child) = heapY(parent)
            heapC(child) = heapC(parent)
            child = parent
        Loop
        heapX(child) = x
        heapY(child) = y
        heapC(child) = c
    End Sub

    ''' <summary>
    ''' The AP cost (x; 9999 when impossible) for unit unr to step from (fromX, fromY) into the
    ''' neighbouring hex (toX, toY): the highest cost among its subformations, each with its own
    ''' move type, theater and MoveRedux (air subformations pay half, as ExecuteMovement charges
    ''' them). y is 1 when the step runs on a road. asAttack costs the step into an enemy hex for an
    ''' attack. origX and origY are the start of the move; constructMode (1 before, 2 after a road
    ''' or bridge is built) is measured on the map as it is at the call.
    ''' </summary>
    Public Function MoveApCostPreview(ByVal unr As Integer, ByVal origX As Integer, ByVal origY As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal fromMap As Integer, ByVal toX As Integer, ByVal toY As Integer, ByVal toMap As Integer, ByVal asAttack As Boolean, Optional ByVal b11 As Boolean = False, Optional ByVal b12 As Boolean = False, Optional ByVal b13 As Boolean = False, Optional ByVal b14 As Boolean = False, Optional ByVal b15 As Boolean = False, Optional ByVal b16 As Boolean = False, Optional ByVal b17 As Boolean = False, Optional ByVal i18 As Integer = -1, Optional ByVal i19 As Integer = 0, Optional ByVal constructMode As Integer = 0, Optional ByVal b21 As Boolean = False, Optional ByVal i22 As Integer = 0, Optional ByVal i23 As Integer = -1, Optional ByVal b24 As Boolean = False, Optional ByVal i25 As Integer = 0) As Coordinate
        Dim result As New Coordinate
        Dim stepCost As Coordinate
        Dim i, sfnr, tp, mt, cost As Integer

        result.x = 9999
        result.onmap = False
        If unr < 0 Or unr > game.Data.UnitCounter Then Return result
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sfnr).Type
            mt = game.Data.SFObj(sfnr).MoveType
            If mt = -1 Then mt = game.Data.SFTypeObj(tp).MoveType
            stepCost = MoveApCostPreview2(origX, origY, game.Data.UnitObj(unr).Regime, mt, game.Data.SFTypeObj(tp).Theater, fromX, fromY, fromMap, toX, toY, toMap, False, False, False, False, False, False, False, False, False, game.Data.SFTypeObj(tp).MoveRedux, False, False, False, False, -1, 0, -1, 0, 0, -1, False, False, False, False, 0, 1.0F, 0, 0, -1)
            If stepCost.onmap = False Then
                result.x = 9999
                result.onmap = False
                Return result
            End If
            cost = stepCost.x
            If game.Data.SFTypeObj(tp).Theater = 2 Then cost = CInt(cost / 2)
            If result.onmap = False Or cost > result.x Then
                result.x = cost
                result.y = stepCost.y
                result.onmap = True
            End If
        Next
        result.map = toMap
        Return result
    End Function

    ''' <summary>
    ''' As MoveApCostPreview, for the AI: only the AP cost is returned.
    ''' </summary>
    Public Function MoveApCostPreview3(ByVal unr As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal fromMap As Integer, ByVal toX As Integer, ByVal toY As Integer, ByVal toMap As Integer, ByVal asAttack As Boolean, Optional ByVal b9 As Boolean = False, Optional ByVal b10 As Boolean = False, Optional ByVal b11 As Boolean = False, Optional ByVal b12 As Boolean = False, Optional ByVal b13 As Boolean = False, Optional ByVal b14 As Boolean = False, Optional ByVal b15 As Boolean = False, Optional ByVal i16 As Integer = -1, Optional ByVal i17 As Integer = 0, Optional ByVal blockMatrix As MapMatrix2Boolean = Nothing, Optional ByVal maxDistance As Integer = 9999, Optional ByVal customCalls As Object = Nothing) As Integer
        If Not IsNothing(blockMatrix) Then
            If blockMatrix.Value(toX, toY) Then Return 9999
        End If
        Return MoveApCostPreview(unr, fromX, fromY, fromX, fromY, fromMap, toX, toY, toMap, asAttack).x
    End Function

    ''' <summary>
    ''' Move prediction for unit unr from (x, y, map), costed with its slowest subformation: its
    ''' lowest AP plus extraAP, or with useAsBudget extraAP itself (when above 0). airMode (or
    ''' carrierMode for a transport flight) predicts the flight of its air subformations with their
    ''' lowest air AP, capped by their readiness; without canLand an air unit must fly back, so it
    ''' gets half. zocBlocks stops the route in hostile ZOC; ignoreEnemyUnits lets it pass hexes
    ''' with enemy units. withAttacks marks in EditObj.TempAttack every side from which a reached
    ''' hex lets the unit attack a neighbouring hex with visible enemies. EditObj.TempString, the
    ''' text the classic map shows over a hex, is made anew and empty. Returns the reached hexes.
    ''' </summary>
    Public Function MakeMovePrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal zocBlocks As Boolean, ByVal b6 As Boolean, ByVal airMode As Boolean, ByVal carrierMode As Boolean, ByVal useAsBudget As Boolean, ByVal extraAP As Integer, ByVal withAttacks As Boolean, ByVal canLand As Boolean, Optional ByVal b13 As Boolean = False, Optional ByVal b14 As Boolean = False, Optional ByVal b15 As Boolean = False, Optional ByVal ignoreEnemyUnits As Boolean = False, Optional ByVal b17 As Boolean = False, Optional ByVal i18 As Integer = -1, Optional ByVal b19 As Boolean = False, Optional ByVal b20 As Boolean = False, Optional ByVal obj21 As Object = Nothing) As CoordList
        Dim result As CoordList
        Dim sfnr, mt, theater, budget, redux, i, side, dir, attackCost As Integer
        Dim reached As Coordinate
        Dim ncoord As Coordinate

        RedimTempAttack(False)
        ReDim game.EditObj.TempString(game.Data.MapCounter)
        For i = 0 To game.Data.MapCounter
            game.EditObj.TempString(i) = New MapMatrix2String(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight)
        Next
        If unr < 0 Or unr > game.Data.UnitCounter Then
            RedimTempValue(9999)
            RedimTempCameFrom()
            Return New CoordList
        End If
        If airMode Or carrierMode Then
            theater = 2
            sfnr = GetLowestSpeed(unr, -1, True, 2)
            budget = Math.Min(GetLowestAirAp(unr), GetLowestAirRdn(unr, False))
        Else
            sfnr = GetLowestSpeed(unr, -1, True, -1)
            budget = GetLowestAp(unr, False)
            theater = 0
            If HasUnitNavySF(unr) And (HasUnitlandSF(unr) = False Or IsHexSea(x, y, map)) Then theater = 1
            If HasUnitAirSF(unr, False, False, False) And HasUnitlandSF(unr) = False And HasUnitNavySF(unr) = False Then theater = 2
        End If
        If sfnr = -1 Then
            RedimTempValue(9999)
            RedimTempCameFrom()
            Return New CoordList
        End If
        mt = game.Data.SFObj(sfnr).MoveType
        If mt = -1 Then mt = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).MoveType
        redux = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).MoveRedux
        If useAsBudget And extraAP > 0 Then
            budget = extraAP
        Else
            budget += extraAP
        End If
        If theater = 2 And canLand = False Then budget = CInt(Math.Floor(budget / 2))
        ' Air steps cost half, as ExecuteMovement charges them, so the budget counts double.
        If theater = 2 Then budget = budget * 2
        result = MakeMovePrediction2(game.Data.UnitObj(unr).Regime, mt, theater, budget, x, y, map, zocBlocks And theater <> 2, False, False, ignoreEnemyUnits = False And theater <> 2, False, False, False, False, False, False, False, redux)
        If theater = 2 Then
            For i = 0 To result.counter
                reached = result.coord(i)
                game.EditObj.TempValue(map).Value(reached.x, reached.y) = CInt(Math.Ceiling(game.EditObj.TempValue(map).Value(reached.x, reached.y) / 2))
                result.coord(i).data1 = game.EditObj.TempValue(map).Value(reached.x, reached.y)
            Next
            budget = CInt(budget / 2)
        End If
        If withAttacks Then
            For i = 0 To result.counter
                reached = result.coord(i)
                For dir = 1 To 6
                    ncoord = HexNeighbour(reached.x, reached.y, map, dir)
                    If ncoord.onmap Then
                        If VisibleEnemyUnitsInHex(ncoord.x, ncoord.y, map, game.Data.UnitObj(unr).Regime, False, False, False) Then
                            attackCost = MoveApCostPreview(unr, x, y, reached.x, reached.y, map, ncoord.x, ncoord.y, map, True).x
                            If attackCost < 9999 And reached.data1 + attackCost <= budget Then
                                side = HexFacing(ncoord.x, ncoord.y, map, reached.x, reached.y, map) - 1
                                If side > -1 Then game.EditObj.TempAttack(map).Value(ncoord.x, ncoord.y, side) = True
                            End If
                        End If
                    End If
                Next
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' The AI's move prediction: MakeMovePrediction for unit unr, where the hexes marked in
    ''' blockMatrix cannot be entered and routes end after maxDistance hexes. role (an AI role of
    ''' the air prediction), customCalls and aiTheater are the AI's own context.
    ''' </summary>
    Public Function MakeMovePrediction3(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal zocBlocks As Boolean, ByVal b6 As Boolean, ByVal airMode As Boolean, ByVal carrierMode As Boolean, ByVal useAsBudget As Boolean, ByVal extraAP As Integer, ByVal withAttacks As Boolean, ByVal canLand As Boolean, ByVal b13 As Boolean, ByVal b14 As Boolean, ByVal b15 As Boolean, ByVal ignoreEnemyUnits As Boolean, ByVal b17 As Boolean, ByVal i18 As Integer, ByVal role As Integer, ByVal blockMatrix As MapMatrix2Boolean, Optional ByVal maxDistance As Integer = 9999, Optional ByVal customCalls As Object = Nothing, Optional ByVal aiTheater As Object = Nothing) As CoordList
        Dim result As CoordList
        Dim tx, ty, reg As Integer
        Dim saved(,) As Integer

        reg = game.Data.UnitObj(unr).Regime
        If Not IsNothing(blockMatrix) And reg > -1 Then
            ' Blocked hexes get a prohibitive AP penalty for the regime during the prediction, the
            ' way the event code blocks hexes, and their own penalty back afterwards.
            ReDim saved(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
            For tx = 0 To game.Data.MapObj(map).MapWidth
                For ty = 0 To game.Data.MapObj(map).MapHeight
                    saved(tx, ty) = game.Data.MapObj(map).HexObj(tx, ty).APPenalty(reg)
                    If blockMatrix.Value(tx, ty) And Not (tx = x And ty = y) Then game.Data.MapObj(map).HexObj(tx, ty).APPenalty(reg) = 9999
                Next
            Next
        End If
        result = MakeMovePrediction(unr, x, y, map, zocBlocks, b6, airMode, carrierMode, useAsBudget, extraAP, withAttacks, canLand, b13, b14, b15, ignoreEnemyUnits, b17, i18)
        If Not IsNothing(blockMatrix) And reg > -1 Then
            For tx = 0 To game.Data.MapObj(map).MapWidth
                For ty = 0 To game.Data.MapObj(map).MapHeight
                    game.Data.MapObj(map).HexObj(tx, ty).APPenalty(reg) = saved(tx, ty)
                Next
            Next
        End If
        If maxDistance < 9999 Then
            For tx = 0 To game.Data.MapObj(map).MapWidth
                For ty = 0 To game.Data.MapObj(map).MapHeight
                    If game.EditObj.TempValue(map).Value(tx, ty) < 9999 Then
                        If Distance(x, y, map, tx, ty, map, maxDistance) > maxDistance Then
                            game.EditObj.TempValue(map).Value(tx, ty) = 9999
                            game.EditObj.TempCameFrom(map).Value(tx, ty).onmap = False
                        End If
                    End If
                Next
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Move prediction for the group order: every unit that moves with unr (the own units on its
    ''' hex under RuleVar 954, else the units of its historical unit) must reach a hex, so
    ''' TempValue holds the highest cost among them and 9999 where one of them cannot get there.
    ''' TempCameFrom holds the routes of unr. Returns the hexes the whole group reaches.
    ''' </summary>
    Public Function MakeMovePredictionGroup(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal zocBlocks As Boolean, ByVal b6 As Boolean, ByVal airMode As Boolean, ByVal carrierMode As Boolean, ByVal useAsBudget As Boolean, ByVal extraAP As Integer, ByVal withAttacks As Boolean, ByVal canLand As Boolean, ByVal b13 As Boolean, ByVal b14 As Boolean, ByVal b15 As Boolean, ByVal ignoreEnemyUnits As Boolean, ByVal b17 As Boolean, ByVal i18 As Integer) As CoordList
        Dim result As New CoordList
        Dim highest As MapMatrix2
        Dim u, tx, ty As Integer
        Dim inGroup As Boolean

        If unr < 0 Then Return result
        highest = Nothing
        ' the others first, so the attack sides (TempAttack) and routes of unr made last survive
        For u = 0 To game.Data.UnitCounter
            If u <> unr And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = game.Data.UnitObj(unr).Regime And game.Data.UnitObj(u).X > -1 Then
                If game.Data.RuleVar(954) = 1 Then
                    inGroup = (game.Data.UnitObj(u).X = game.Data.UnitObj(unr).X And game.Data.UnitObj(u).Y = game.Data.UnitObj(unr).Y And game.Data.UnitObj(u).Map = game.Data.UnitObj(unr).Map)
                Else
                    inGroup = (game.Data.UnitObj(unr).Historical > -1 And game.Data.UnitObj(u).Historical = game.Data.UnitObj(unr).Historical)
                End If
                If inGroup Then
                    MakeMovePrediction(u, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, zocBlocks, b6, airMode, carrierMode, useAsBudget, extraAP, False, canLand, b13, b14, b15, ignoreEnemyUnits, b17, i18)
                    If IsNothing(highest) Then
                        highest = game.EditObj.TempValue(map).Clone
                    Else
                        For tx = 0 To game.Data.MapObj(map).MapWidth
                            For ty = 0 To game.Data.MapObj(map).MapHeight
                                If game.EditObj.TempValue(map).Value(tx, ty) > highest.Value(tx, ty) Then highest.Value(tx, ty) = game.EditObj.TempValue(map).Value(tx, ty)
                            Next
                        Next
                    End If
                End If
            End If
        Next
        MakeMovePrediction(unr, x, y, map, zocBlocks, b6, airMode, carrierMode, useAsBudget, extraAP, withAttacks, canLand, b13, b14, b15, ignoreEnemyUnits, b17, i18)
        If Not IsNothing(highest) Then
            For tx = 0 To game.Data.MapObj(map).MapWidth
                For ty = 0 To game.Data.MapObj(map).MapHeight
                    If highest.Value(tx, ty) > game.EditObj.TempValue(map).Value(tx, ty) Then game.EditObj.TempValue(map).Value(tx, ty) = highest.Value(tx, ty)
                Next
            Next
        End If
        result.AddCoord(x, y, map, 0, 0)
        For tx = 0 To game.Data.MapObj(map).MapWidth
            For ty = 0 To game.Data.MapObj(map).MapHeight
                If game.EditObj.TempValue(map).Value(tx, ty) < 9999 And Not (tx = x And ty = y) Then result.AddCoord(tx, ty, map, game.EditObj.TempValue(map).Value(tx, ty), 0)
            Next
        Next
        Return result
    End Function

    '----------------------------------------------------------------------------------------------
    ' Logistics (LIS) network, air bridges and the supply layers. LISpoints(0 to 5) of a hex are
    ' the points its network edges carry out of each side, LISpoints(6) what the hex itself holds.
    ' Air bridges are rows of string list SE_Data 534: 0 regime id, 1-2 from hex, 3-4 to hex,
    ' 5 current and 6 start air points, 7 damage percentage, 8 bridge number, 9 state (0 to set
    ' up, 1 active, -1 to close), 10 maximum transport size, 11 ideal start points. Their log is
    ' SE_Data 535: 0 regime id, 1 bridge number, 2 text, 3 detail.
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Spreads logistics from (x, y) over the LIS network of the regime whose turn it is: every
    ''' hex gets in EditObj.TempValue(0) the most points a route from the start can bring there
    ''' (the lowest edge and hex value on its best route, 0 where none reaches), and its route in
    ''' TempCameFrom(0). With allowAir, active air bridges of the regime add legs from their source
    ''' to their target carrying their current air points (data1 1, data2 the number of air legs
    ''' and penalty the damage percentage on the came-from); preferAir makes such legs win ties;
    ''' minSize (above 0) only uses bridges taking transports that large; minPoints (above 0)
    ''' leaves out edges carrying less; maxSteps limits the route length. mode 1 does not let the
    ''' start hex's own points limit the routes. The remaining options change nothing here.
    ''' </summary>
    Public Sub MakeMovePredictionLIS(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal mode As Integer, ByVal b5 As Boolean, ByVal mustHaveRoads As Boolean, ByVal allowAir As Boolean, ByVal minSize As Integer, ByVal maxSteps As Integer, ByVal preferAir As Boolean, ByVal b11 As Boolean, ByVal recalc As Boolean, ByVal minPoints As Integer)
        Dim steps(,) As Integer
        Dim changed As Boolean
        Dim cx, cy, dir, od, edge, value, best, bridgeList, row, fx, fy, tx, ty, airPts, regId, passes As Integer
        Dim ncoord As Coordinate

        RedimTempValue(0)
        RedimTempCameFrom()
        If x < 0 Or y < 0 Then Exit Sub
        ReDim steps(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        If mode = 1 Then
            game.EditObj.TempValue(0).Value(x, y) = 999999
        Else
            game.EditObj.TempValue(0).Value(x, y) = Math.Max(1, game.Data.MapObj(0).HexObj(x, y).LISpoints(6))
        End If
        bridgeList = -1
        regId = -1
        If game.Data.Turn > -1 Then regId = game.Data.RegimeObj(game.Data.Turn).id
        If allowAir Then bridgeList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))

        ' The widest routes are found by relaxing until nothing improves (a route only gets a
        ' hex when it brings more points than any route before).
        changed = True
        Do While changed And passes < 1000
            changed = False
            passes += 1
            For cx = 0 To game.Data.MapObj(0).MapWidth
                For cy = 0 To game.Data.MapObj(0).MapHeight
                    If game.EditObj.TempValue(0).Value(cx, cy) > 0 And steps(cx, cy) < maxSteps Then
                        For dir = 1 To 6
                            ncoord = HexNeighbour(cx, cy, 0, dir)
                            If ncoord.onmap And Not (ncoord.x = x And ncoord.y = y) Then
                                od = (dir + 2) Mod 6
                                edge = Math.Min(game.Data.MapObj(0).HexObj(cx, cy).LISpoints(dir - 1), game.Data.MapObj(0).HexObj(ncoord.x, ncoord.y).LISpoints(od))
                                If mustHaveRoads And game.Data.MapObj(0).HexObj(cx, cy).RoadType(dir - 1) = -1 Then edge = 0
                                If edge > 0 And (minPoints < 1 Or edge >= minPoints) Then
                                    value = Math.Min(game.EditObj.TempValue(0).Value(cx, cy), edge)
                                    If game.Data.MapObj(0).HexObj(ncoord.x, ncoord.y).LISpoints(6) > 0 Then value = Math.Min(value, game.Data.MapObj(0).HexObj(ncoord.x, ncoord.y).LISpoints(6))
                                    If value > game.EditObj.TempValue(0).Value(ncoord.x, ncoord.y) Then
                                        game.EditObj.TempValue(0).Value(ncoord.x, ncoord.y) = value
                                        game.EditObj.TempCameFrom(0).Value(ncoord.x, ncoord.y).x = cx
                                        game.EditObj.TempCameFrom(0).Value(ncoord.x, ncoord.y).y = cy
                                        game.EditObj.TempCameFrom(0).Value(ncoord.x, ncoord.y).map = 0
                                        game.EditObj.TempCameFrom(0).Value(ncoord.x, ncoord.y).onmap = True
                                        game.EditObj.TempCameFrom(0).Value(ncoord.x, ncoord.y).data1 = 0
                                        game.EditObj.TempCameFrom(0).Value(ncoord.x, ncoord.y).data2 = game.EditObj.TempCameFrom(0).Value(cx, cy).data2
                                        game.EditObj.TempCameFrom(0).Value(ncoord.x, ncoord.y).penalty = game.EditObj.TempCameFrom(0).Value(cx, cy).penalty
                                        steps(ncoord.x, ncoord.y) = steps(cx, cy) + 1
                                        changed = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            If bridgeList > -1 Then
                For row = 0 To game.Data.StringListObj(bridgeList).Length
                    If CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 0))) = regId And CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 9))) = 1 Then
                        fx = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 1)))
                        fy = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 2)))
                        tx = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 3)))
                        ty = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 4)))
                        airPts = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 5)))
                        If minSize > 0 And CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 10))) < minSize Then airPts = 0
                        If fx >= 0 And fy >= 0 And tx >= 0 And ty >= 0 And airPts > 0 And Not (tx = x And ty = y) Then
                            If game.EditObj.TempValue(0).Value(fx, fy) > 0 And steps(fx, fy) < maxSteps Then
                                value = Math.Min(game.EditObj.TempValue(0).Value(fx, fy), airPts)
                                best = game.EditObj.TempValue(0).Value(tx, ty)
                                If value > best Or (preferAir And value = best And value > 0 And game.EditObj.TempCameFrom(0).Value(tx, ty).data1 < 1) Then
                                    game.EditObj.TempValue(0).Value(tx, ty) = value
                                    game.EditObj.TempCameFrom(0).Value(tx, ty).x = fx
                                    game.EditObj.TempCameFrom(0).Value(tx, ty).y = fy
                                    game.EditObj.TempCameFrom(0).Value(tx, ty).map = 0
                                    game.EditObj.TempCameFrom(0).Value(tx, ty).onmap = True
                                    game.EditObj.TempCameFrom(0).Value(tx, ty).data1 = 1
                                    game.EditObj.TempCameFrom(0).Value(tx, ty).data2 = game.EditObj.TempCameFrom(0).Value(fx, fy).data2 + 1
                                    game.EditObj.TempCameFrom(0).Value(tx, ty).penalty = Math.Min(100, game.EditObj.TempCameFrom(0).Value(fx, fy).penalty + CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 7))))
                                    steps(tx, ty) = steps(fx, fy) + 1
                                    changed = True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Loop
        If mode = 1 Then game.EditObj.TempValue(0).Value(x, y) = Math.Max(1, game.Data.MapObj(0).HexObj(x, y).LISpoints(6))
    End Sub

    ''' <summary>
    ''' Stores the six lane traffic levels (0 to 7) and the truck, rail and pull switches of hex
    ''' (x, y) for the regime whose turn it is, in the form GetLisTraffic reads.
    ''' </summary>
    Public Sub SetLisTraffic(ByVal x As Integer, ByVal y As Integer, ByVal traffic As NeighboursExtra)
        Dim v, d As Integer

        If game.Data.Turn < 0 Or IsNothing(traffic) Then Exit Sub
        If IsNothing(game.Data.RegimeObj(game.Data.Turn).Trafic) Then ReDim game.Data.RegimeObj(game.Data.Turn).Trafic(0)
        If IsNothing(game.Data.RegimeObj(game.Data.Turn).Trafic(0)) Then game.Data.RegimeObj(game.Data.Turn).Trafic(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        v = 0
        For d = 0 To 5
            v = v Or ((Math.Max(0, Math.Min(7, traffic.data(d)))) << (3 * d))
        Next
        If traffic.truck = False Then v = v Or (1 << 18)
        If traffic.rail = False Then v = v Or (1 << 19)
        If traffic.pull = False Then v = v Or (1 << 20)
        game.Data.RegimeObj(game.Data.Turn).Trafic(0).Value(x, y) = v
    End Sub

    ''' <summary>
    ''' The row of SE_Data 534 for the air bridge of regime id regId from (fromX, fromY) to
    ''' (toX, toY), or -1.
    ''' </summary>
    Public Function Air_getAirBridgeRowNr(ByVal regId As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal toX As Integer, ByVal toY As Integer) As Integer
        Dim bridgeList, row As Integer

        bridgeList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        If bridgeList < 0 Then Return -1
        For row = 0 To game.Data.StringListObj(bridgeList).Length
            If CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 0))) = regId Then
                If CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 1))) = fromX And CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 2))) = fromY Then
                    If CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 3))) = toX And CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 4))) = toY Then Return row
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Puts unit unr on the air bridge from (fromX, fromY) to (toX, toY), or takes it off when it
    ''' is on that bridge already (historical vars 55 on, 56-57 target). Putting it on makes the
    ''' bridge row (state 0, the next free bridge number) when the regime has none there yet;
    ''' taking the last unit off marks the row to be closed. Returns 1 when the unit joined, 0 when
    ''' it left and -1 when nothing could be done.
    ''' </summary>
    Public Function AirBridgeInput(ByVal unr As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal toX As Integer, ByVal toY As Integer) As Integer
        Dim his, bridgeList, row, regId, i, nr, highest, others As Integer

        If unr < 0 Then Return -1
        his = game.Data.UnitObj(unr).Historical
        If his < 0 Then Return -1
        bridgeList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        If bridgeList < 0 Then Return -1
        regId = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id
        row = Air_getAirBridgeRowNr(regId, fromX, fromY, toX, toY)
        If game.Data.HistoricalUnitObj(his).GiveHisVarValue(55) > 0 And game.Data.HistoricalUnitObj(his).GiveHisVarValue(56) = toX And game.Data.HistoricalUnitObj(his).GiveHisVarValue(57) = toY Then
            For i = 55 To 59
                game.Data.HistoricalUnitObj(his).SetHisVarValue(i, 0)
            Next
            For i = 0 To game.Data.UnitCounter
                If i <> unr And game.Data.UnitObj(i).X = fromX And game.Data.UnitObj(i).Y = fromY And game.Data.UnitObj(i).Regime = game.Data.UnitObj(unr).Regime And game.Data.UnitObj(i).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).GiveHisVarValue(55) > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).GiveHisVarValue(56) = toX And game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).GiveHisVarValue(57) = toY Then others += 1
                End If
            Next
            If others = 0 And row > -1 Then game.Data.StringListObj(bridgeList).Data(row, 9) = "-1"
            Return 0
        End If
        game.Data.HistoricalUnitObj(his).SetHisVarValue(55, 1)
        game.Data.HistoricalUnitObj(his).SetHisVarValue(56, toX)
        game.Data.HistoricalUnitObj(his).SetHisVarValue(57, toY)
        If row = -1 Then
            highest = 0
            For i = 0 To game.Data.StringListObj(bridgeList).Length
                nr = CInt(Val(game.Data.StringListObj(bridgeList).Data(i, 8)))
                If nr > highest Then highest = nr
            Next
            game.Data.StringListObj(bridgeList).AddRowWithData(regId.ToString, fromX.ToString, fromY.ToString, toX.ToString, toY.ToString, "0", "0", "0", (highest + 1).ToString, "0", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        ElseIf CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 9))) = -1 Then
            game.Data.StringListObj(bridgeList).Data(row, 9) = "0"
        End If
        Return 1
    End Function

    ''' <summary>
    ''' The row of SE_Data 534 of an air bridge of the regime whose turn it is between the two
    ''' hexes, in either direction, or -1.
    ''' </summary>
    Private Function Air_FindBridgeRow(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim row As Integer

        If game.Data.Turn < 0 Then Return -1
        row = Air_getAirBridgeRowNr(game.Data.RegimeObj(game.Data.Turn).id, x1, y1, x2, y2)
        If row = -1 Then row = Air_getAirBridgeRowNr(game.Data.RegimeObj(game.Data.Turn).id, x2, y2, x1, y1)
        Return row
    End Function

    ''' <summary>
    ''' The air points the air bridge between the two hexes still carries this turn (0 when there
    ''' is none).
    ''' </summary>
    Public Function Air_getLisFromAirBridge(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim row, bridgeList As Integer

        row = Air_FindBridgeRow(x1, y1, x2, y2)
        If row = -1 Then Return 0
        bridgeList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        Return CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 5)))
    End Function

    ''' <summary>
    ''' The damage percentage transports take on the air bridge between the two hexes.
    ''' </summary>
    Public Function Air_GetDamForAirBridge(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim row, bridgeList As Integer

        row = Air_FindBridgeRow(x1, y1, x2, y2)
        If row = -1 Then Return 0
        bridgeList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        Return CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 7)))
    End Function

    ''' <summary>
    ''' Uses pts air points of the air bridge between the two hexes. True when the bridge exists
    ''' and had points; it never goes below 0.
    ''' </summary>
    Public Function Air_removeLisFromAirBridge(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal pts As Integer) As Boolean
        Dim row, bridgeList, current As Integer

        row = Air_FindBridgeRow(x1, y1, x2, y2)
        If row = -1 Then Return False
        bridgeList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        current = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 5)))
        If current < 1 Then Return False
        game.Data.StringListObj(bridgeList).Data(row, 5) = Math.Max(0, current - pts).ToString
        Return True
    End Function

    ''' <summary>
    ''' Losses from amount at a damage percentage: the exact share, with the fraction rounded up
    ''' by chance (2.3 becomes 3 three times in ten).
    ''' </summary>
    Public Function Air_GetRandomizedRoundingDam(ByVal amount As Integer, ByVal damPercent As Integer) As Integer
        Dim exact As Double
        Dim whole As Integer

        If amount <= 0 Or damPercent <= 0 Then Return 0
        exact = amount * Math.Min(100, damPercent) / 100
        whole = CInt(Math.Floor(exact))
        If DrawMod.RandyNumber.NextDouble() < exact - whole Then whole += 1
        Return Math.Min(amount, whole)
    End Function

    ''' <summary>
    ''' Damages unit unr by damPercent: each subformation loses that share of its troops (rounded
    ''' by chance); emptied subformations are removed.
    ''' </summary>
    Public Sub Air_applyDamToUnit(ByVal unr As Integer, ByVal damPercent As Integer)
        Dim i, sfnr, lost As Integer

        If unr < 0 Or damPercent <= 0 Then Exit Sub
        For i = game.Data.UnitObj(unr).SFCount To 0 Step -1
            sfnr = game.Data.UnitObj(unr).SFList(i)
            lost = Air_GetRandomizedRoundingDam(game.Data.SFObj(sfnr).Qty, damPercent)
            If lost > 0 Then
                game.Data.SFObj(sfnr).Qty -= lost
                If game.Data.SFObj(sfnr).Qty <= 0 Then game.Data.RemoveSF(sfnr)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The air points air bridge number bridgeNr of regime regnr can expect next turn: the carry
    ''' capacity of the air units on it that can reach the target with their air AP and readiness.
    ''' </summary>
    Public Function Air_getNextTurnAirPoints(ByVal regnr As Integer, ByVal bridgeNr As Integer) As Integer
        Dim bridgeList, row, fx, fy, tx, ty, u, his, i, sfnr, pts, range, perHex As Integer

        bridgeList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        If bridgeList < 0 Or regnr < 0 Then Return 0
        row = game.Data.StringListObj(bridgeList).FindRow2(0, game.Data.RegimeObj(regnr).id, 8, bridgeNr)
        If row = -1 Then Return 0
        fx = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 1)))
        fy = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 2)))
        tx = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 3)))
        ty = CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 4)))
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X = fx And game.Data.UnitObj(u).Y = fy Then
                his = game.Data.UnitObj(u).Historical
                If his > -1 Then
                    If game.Data.HistoricalUnitObj(his).GiveHisVarValue(55) > 0 And game.Data.HistoricalUnitObj(his).GiveHisVarValue(56) = tx And game.Data.HistoricalUnitObj(his).GiveHisVarValue(57) = ty Then
                        perHex = Math.Max(1, GetLowestAirApRule(u))
                        range = CInt(Math.Floor(Math.Min(GetLowestAirAp(u), GetLowestAirRdn(u, False)) / perHex))
                        If range >= Distance(fx, fy, 0, tx, ty, 0, 9999) Then
                            For i = 0 To game.Data.UnitObj(u).SFCount
                                sfnr = game.Data.UnitObj(u).SFList(i)
                                If game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater = 2 Then
                                    pts += game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).CarryCap * game.Data.SFObj(sfnr).Qty
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Logs, for every air bridge of regime regnr, prefix, its current air points and suffix to
    ''' the air bridge log (SE_Data 535).
    ''' </summary>
    Public Sub Air_LogUpdateForAll(ByVal regnr As Integer, ByVal prefix As String, ByVal suffix As String)
        Dim bridgeList, logList, row, regId As Integer

        If regnr < 0 Then Exit Sub
        bridgeList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        logList = GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 535, 0, 0))
        If bridgeList < 0 Or logList < 0 Then Exit Sub
        regId = game.Data.RegimeObj(regnr).id
        For row = 0 To game.Data.StringListObj(bridgeList).Length
            If CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 0))) = regId And CInt(Val(game.Data.StringListObj(bridgeList).Data(row, 9))) = 1 Then
                game.Data.StringListObj(logList).AddRowWithData(regId.ToString, game.Data.StringListObj(bridgeList).Data(row, 8), prefix & game.Data.StringListObj(bridgeList).Data(row, 5) & suffix)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A colour of its own for air bridge row nr, for the letter box drawn on the map.
    ''' </summary>
    Public Function Air_GetColor(ByVal nr As Integer) As Color
        Select Case (Math.Abs(nr) Mod 8)
            Case 0 : Return Color.FromArgb(220, 200, 40, 40)
            Case 1 : Return Color.FromArgb(220, 40, 90, 200)
            Case 2 : Return Color.FromArgb(220, 40, 160, 60)
            Case 3 : Return Color.FromArgb(220, 200, 150, 30)
            Case 4 : Return Color.FromArgb(220, 140, 50, 170)
            Case 5 : Return Color.FromArgb(220, 30, 160, 160)
            Case 6 : Return Color.FromArgb(220, 150, 90, 50)
            Case Else : Return Color.FromArgb(220, 90, 90, 90)
        End Select
    End Function

    ''' <summary>
    ''' The highest airfield level the unit's air subformations need: the largest troop Size (type
    ''' var 22) among them, 0 for a unit without air.
    ''' </summary>
    Public Function SE1_GetUnitMinimumAirfieldLevel(ByVal unr As Integer) As Integer
        Dim i, sfnr, tp, level As Integer

        If unr < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sfnr).Type
            If game.Data.SFTypeObj(tp).Theater = 2 Then
                If game.Data.SFTypeObj(tp).SFTypeVar(22) > level Then level = game.Data.SFTypeObj(tp).SFTypeVar(22)
            End If
        Next
        Return level
    End Function

    ''' <summary>
    ''' Fills EditObj.TempValue2(map) with the air supply reach from (x, y): the supply AP cost
    ''' (air supply move type RuleVar 857, range RuleVar 858) for the regime whose turn it is, 9999
    ''' beyond. TempValue and TempCameFrom are left as they were.
    ''' </summary>
    Public Sub AirSupplyNeeded(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        Dim keepValue() As MapMatrix2
        Dim keepCameFrom() As MapMatrix2Coordinate

        keepValue = game.EditObj.TempValue
        keepCameFrom = game.EditObj.TempCameFrom
        MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(857)), 2, CInt(game.Data.RuleVar(858)), x, y, map, False, False, False, False)
        If IsNothing(game.EditObj.TempValue2) Then RedimTempValue2(9999)
        game.EditObj.TempValue2(map) = game.EditObj.TempValue(map)
        game.EditObj.TempValue = keepValue
        game.EditObj.TempCameFrom = keepCameFrom
    End Sub

    ''' <summary>
    ''' The supply layer of regime regnr into EditObj.TempSup (cost of reaching each hex with
    ''' supply from its HQs, 9999 beyond RuleVar 3) and TempSupCameFrom: from HQ hq when given,
    ''' from unit unr's HQ chain when given, else from all its HQs. With repaint every hex of the
    ''' layer is added to EditObj.TempCoordList. TempValue and TempCameFrom are left as they were.
    ''' </summary>
    Public Sub MakeSupplyLayer3(ByVal unr As Integer, ByVal hq As Integer, ByVal map As Integer, ByVal repaint As Boolean, ByVal withCameFrom As Boolean)
        Dim starts As New CoordList
        Dim keepValue() As MapMatrix2
        Dim keepCameFrom() As MapMatrix2Coordinate
        Dim u, regnr, x, y As Integer

        regnr = game.Data.Turn
        If unr > -1 Then regnr = game.Data.UnitObj(unr).Regime
        If regnr < 0 Then Exit Sub
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).IsHQ And game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Map = map Then
                If u = hq Or (hq = -1 And (unr = -1 Or u = unr Or IsUnitInHQChain(unr, u))) Then starts.AddCoord(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map)
            End If
        Next
        keepValue = game.EditObj.TempValue
        keepCameFrom = game.EditObj.TempCameFrom
        RedimTempSup(9999)
        If starts.counter > -1 Then
            MakeMovePrediction2_multiStart(starts, regnr, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), -1, -1, map, True, True, True, True)
            game.EditObj.TempSup(map) = game.EditObj.TempValue(map)
            If withCameFrom Then game.EditObj.TempSupCameFrom(map) = game.EditObj.TempCameFrom(map)
        End If
        game.EditObj.TempValue = keepValue
        game.EditObj.TempCameFrom = keepCameFrom
        If repaint Then
            If IsNothing(game.EditObj.TempCoordList) Then game.EditObj.TempCoordList = New CoordList
            For x = 0 To game.Data.MapObj(map).MapWidth
                For y = 0 To game.Data.MapObj(map).MapHeight
                    game.EditObj.TempCoordList.AddCoord(x, y, map)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' The supply layer shown for unit unr: the reach of supply from its HQ chain (MakeSupplyLayer3).
    ''' </summary>
    Public Sub MakeSupplyLayer(ByVal unr As Integer, Optional ByVal repaint As Boolean = True)
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        MakeSupplyLayer3(unr, -1, game.Data.UnitObj(unr).Map, repaint, True)
    End Sub

    ''' <summary>
    ''' Credits the losses to anti-supply on the route from (x1, y1) to (x2, y2), traced back
    ''' through TempCameFrom: the hostile units whose anti-supply reaches the route share supplyLost
    ''' and qty troops of sftype by their anti-supply, in their regime's statistics and on their
    ''' hex; the losing regime's losses are noted on the receiving hex.
    ''' </summary>
    Public Sub SetAntiSupplyKills(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal supplyLost As Integer, ByVal sftype As Integer, ByVal qty As Integer)
        Dim share As SimpleList
        Dim reg, u, d, total, nr, killer As Integer

        reg = game.Data.Turn
        If reg < 0 Or x2 < 0 Or y2 < 0 Or map2 < 0 Then Exit Sub
        share = AntiSupplyOnRoute(x1, y1, map1, x2, y2, map2, reg)
        If supplyLost > 0 Then game.Data.MapObj(map2).HexObj(x2, y2).SupplyLost(reg) += supplyLost
        If qty > 0 And sftype > -1 Then game.Data.MapObj(map2).HexObj(x2, y2).PowerPointsLost(reg) += qty * game.Data.SFTypeObj(sftype).PowerPts
        For nr = 0 To share.Counter
            total += share.Weight(nr)
        Next
        If total < 1 Then Exit Sub
        For nr = 0 To share.Counter
            u = share.Id(nr)
            killer = game.Data.UnitObj(u).Regime
            If supplyLost > 0 Then
                d = CInt(supplyLost * share.Weight(nr) / total)
                game.Data.RegimeObj(killer).SASSupplyKilled += d
                game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).SupplyKilled(killer) += d
            End If
            If qty > 0 And sftype > -1 Then
                d = CInt(qty * share.Weight(nr) / total)
                game.Data.RegimeObj(killer).SASKilled(sftype) += d
                game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).PowerPointsKilled(killer) += d * game.Data.SFTypeObj(sftype).PowerPts
            End If
        Next
    End Sub

    ''' <summary>
    ''' The anti-supply of the units hostile to regime reg on the route from (x1, y1) to (x2, y2):
    ''' the route of the last move prediction (EditObj.TempCameFrom), walked back from the end;
    ''' without one only the end hex counts. On each hex every hostile unit adds Qty * AntiSupply
    ''' (AntiSupplySea on sea) of its subformations whose AntiSupplyRange reaches it. Id is the
    ''' unit, Weight its anti-supply over the whole route. GetAntiSupply and SetAntiSupplyKills
    ''' read it.
    ''' </summary>
    Private Function AntiSupplyOnRoute(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal reg As Integer) As SimpleList
        Dim share As New SimpleList
        Dim cx, cy, cmap, steps, u, i, sfnr, tp, d As Integer
        Dim nextc As Coordinate
        Dim sea, done As Boolean

        cx = x2
        cy = y2
        cmap = map2
        Do While done = False And steps < 9999
            sea = IsHexSea(cx, cy, cmap)
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Map = cmap Then
                    If IsHostileNotSelf(reg, game.Data.UnitObj(u).Regime) Then
                        d = -1
                        For i = 0 To game.Data.UnitObj(u).SFCount
                            sfnr = game.Data.UnitObj(u).SFList(i)
                            tp = game.Data.SFObj(sfnr).Type
                            If game.Data.SFTypeObj(tp).AntiSupplyRange > 0 And (game.Data.SFTypeObj(tp).AntiSupply > 0 Or game.Data.SFTypeObj(tp).AntiSupplySea > 0) Then
                                If d = -1 Then d = Distance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, cmap, cx, cy, cmap, 9999)
                                If d <= game.Data.SFTypeObj(tp).AntiSupplyRange Then
                                    If sea Then
                                        share.AddWeight(u, game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(tp).AntiSupplySea)
                                    Else
                                        share.AddWeight(u, game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(tp).AntiSupply)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            If cx = x1 And cy = y1 And cmap = map1 Then
                done = True
            ElseIf IsNothing(game.EditObj.TempCameFrom) Then
                done = True
            Else
                nextc = game.EditObj.TempCameFrom(cmap).Value(cx, cy)
                If nextc.onmap = False Or (nextc.x = cx And nextc.y = cy And nextc.map = cmap) Then
                    done = True
                Else
                    cx = nextc.x
                    cy = nextc.y
                    cmap = nextc.map
                End If
            End If
            steps += 1
        Loop
        Return share
    End Function

    ''' <summary>
    ''' True when the unit may be reinforced through the logistics network: on the map, not carried
    ''' by another unit, not virtual, part of a historical unit and under an HQ (or an HQ itself).
    ''' </summary>
    Public Function LIS_AutoReinforceRulesValid(ByVal unr As Integer) As Boolean
        If unr < 0 Or unr > game.Data.UnitCounter Then Return False
        If game.Data.UnitObj(unr).X < 0 Then Return False
        If game.Data.UnitObj(unr).OnBoard > -1 Then Return False
        If game.Data.UnitObj(unr).IsVirtual Then Return False
        If game.Data.UnitObj(unr).Historical < 0 Then Return False
        If game.Data.UnitObj(unr).HQ = -1 And game.Data.UnitObj(unr).IsHQ = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The cheapest cost with the supply move type (RuleVar 99) of leaving the hex along one of
    ''' its roads; without a road the hex's own landscape cost.
    ''' </summary>
    Public Function HexLowestRulevar99moveCost(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim side, cost, lowest, mt As Integer

        mt = CInt(game.Data.RuleVar(99))
        lowest = -1
        For side = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RoadType(side) > -1 Then
                cost = game.Data.RoadTypeObj(game.Data.MapObj(map).HexObj(x, y).RoadType(side)).MoveCostOverrule(mt)
                If lowest = -1 Or cost < lowest Then lowest = cost
            End If
        Next
        If lowest = -1 Then lowest = game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).MoveCost(mt)
        Return lowest
    End Function

    ''' <summary>
    ''' For auto-move: the land transfer cost (RuleVar 0 move type) from every hex to the
    ''' destination, plus 1, in a matrix the size of the map; 0 where the destination cannot be
    ''' reached. EditObj's scratch matrices are overwritten.
    ''' </summary>
    Public Function AutoMoveLongRangeMatrix(ByVal destX As Integer, ByVal destY As Integer, ByVal width As Integer, ByVal height As Integer) As AIMatrix
        Dim result As New AIMatrix(game.DC2AIObj, width, height, 0, 0)
        Dim x, y As Integer

        MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(0)), 0, 9998, destX, destY, 0, False, False, False, False)
        For x = 0 To width
            For y = 0 To height
                If game.EditObj.TempValue(0).Value(x, y) < 9999 Then result.Value(x, y) = game.EditObj.TempValue(0).Value(x, y) + 1
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Sets coord.y to the special value of hex (x, y) for regime regnr: the hex's "Special" lib
    ''' var of SE_Data on hexes the regime has seen (with airRecon also on unseen hexes), else 0.
    ''' A value of 2 or more lets a click on the hex open the special event.
    ''' </summary>
    Public Sub MovementSpecialCoordSet(ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByRef coord As Coordinate, ByVal airRecon As Boolean)
        Dim specialVar As Integer

        coord.y = 0
        If regnr < 0 Or x < 0 Or y < 0 Then Exit Sub
        If airRecon = False And game.Data.MapObj(0).HexObj(x, y).LastLT(regnr) = -1 Then Exit Sub
        specialVar = game.Data.FindLibVar("Special", "SE_Data")
        If specialVar < 0 Then Exit Sub
        coord.y = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(specialVar)
    End Sub


    ''' <summary>
    ''' Fuzzy ownership (RuleVar 455): the owner a regime can be sure of is only known on anchor
    ''' hexes (supply bases and sources, VP hexes, landscapes with FuzzyOwnerAssured and hexes with
    ''' units); every other hex is given to the owner whose anchors reach it first, spreading hex by
    ''' hex first along roads and then across any side, regimes other than reg winning a hex reached
    ''' in the same wave (as AITheater.ResetOwner does for the AI). Hexes no anchor reaches are
    ''' unowned. switchOn True puts the fuzzy owners into HexObj.Regime of every map, keeping the
    ''' real owners in TempOwner; switchOn False puts the real owners back. recalc (with switchOn
    ''' False) only renews the blocked markers of reg: a hex with FuzzyBlock whose fuzzy owner is
    ''' reg again is cleared.
    ''' </summary>
    Public Sub MakeFuzzyOwner(ByVal switchOn As Boolean, ByVal recalc As Boolean, ByVal reg As Integer, ByVal b4 As Boolean)
        Dim m, x, y, w, h, wv, pass, h3, dir, ow As Integer
        Dim fz(,) As Integer
        Dim wave(,) As Integer
        Dim anchor, isOK As Boolean
        Dim tcoord As Coordinate

        If switchOn = False And recalc = False Then
            If FuzzyOwnerOn Then
                For m = 0 To game.Data.MapCounter
                    For x = 0 To game.Data.MapObj(m).MapWidth
                        For y = 0 To game.Data.MapObj(m).MapHeight
                            game.Data.MapObj(m).HexObj(x, y).Regime = game.Data.MapObj(m).HexObj(x, y).TempOwner
                            game.Data.MapObj(m).HexObj(x, y).TempOwner = -1
                        Next
                    Next
                Next
                FuzzyOwnerOn = False
            End If
            Exit Sub
        End If
        If switchOn And FuzzyOwnerOn Then Exit Sub

        For m = 0 To game.Data.MapCounter
            w = game.Data.MapObj(m).MapWidth
            h = game.Data.MapObj(m).MapHeight
            ReDim fz(w, h)
            ReDim wave(w, h)
            ' -2: no owner found yet
            For x = 0 To w
                For y = 0 To h
                    fz(x, y) = -2
                    anchor = False
                    With game.Data.MapObj(m).HexObj(x, y)
                        If .Location2 > -1 Then
                            If game.Data.LocTypeObj(game.Data.LocObj(.Location2).Type).isSupplyBase Then anchor = True
                            If game.Data.LocTypeObj(game.Data.LocObj(.Location2).Type).isSupplySource Then anchor = True
                        End If
                        If .VP > 0 Then anchor = True
                        If game.Data.LandscapeTypeObj(.LandscapeType).FuzzyOwnerAssured Then anchor = True
                        If .UnitCounter > -1 Then anchor = True
                        If anchor Then fz(x, y) = .Regime
                    End With
                Next
            Next

            ' pass 1 spreads along roads, pass 2 across any side
            For pass = 1 To 2
                ReDim wave(w, h)
                wv = -1
                isOK = True
                Do While isOK And wv < 9999
                    wv += 1
                    isOK = False
                    For h3 = 1 To 2
                        For x = 0 To w
                            For y = 0 To h
                                ow = fz(x, y)
                                If wave(x, y) = wv And ow > -1 Then
                                    If (h3 = 1 And ow <> reg) Or (h3 = 2 And ow = reg) Then
                                        For dir = 1 To 6
                                            If pass = 2 Or game.Data.MapObj(m).HexObj(x, y).RoadType(dir - 1) > -1 Then
                                                tcoord = HexNeighbour(x, y, m, dir)
                                                If tcoord.onmap Then
                                                    If fz(tcoord.x, tcoord.y) = -2 And wave(tcoord.x, tcoord.y) = 0 Then
                                                        fz(tcoord.x, tcoord.y) = ow
                                                        wave(tcoord.x, tcoord.y) = wv + 1
                                                        isOK = True
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        Next
                    Next
                Loop
            Next

            For x = 0 To w
                For y = 0 To h
                    If fz(x, y) = -2 Then fz(x, y) = -1
                    With game.Data.MapObj(m).HexObj(x, y)
                        If switchOn Then
                            .TempOwner = .Regime
                            .Regime = fz(x, y)
                        ElseIf .FuzzyBlock > 0 And fz(x, y) = reg And reg > -1 Then
                            .FuzzyBlock = 0
                        End If
                    End With
                Next
            Next
        Next
        If switchOn Then FuzzyOwnerOn = True
    End Sub

    ''' <summary>
    ''' Records a change of hex (x, y, map) caused by regime reg (-1 for none) in the history of
    ''' every human regime that sees the hex (reg itself only with allowOwn), numbered
    ''' game.Data.StepNr, for replay in HistoryWindowClass. The record holds what that regime sees
    ''' in the hex after the change: the owner, the power of the visible units (Force, -9999 for
    ''' none, -1 when none is known well enough), the SF type of the strongest one (when at least
    ''' partly known), its historical unit (when fully known) and how many units it sees (Depth).
    ''' For a moving unit unr that the regime sees badly, unknownText (seen but not identified) or
    ''' unseenText (not seen) replaces info when given. attackType above -1 marks a battle with its
    ''' attack sides from neighbours; the losses of EditObj.HisLoss* are taken when HisLossCounter
    ''' is above -1. facing (0-5) is the side a unit came in by.
    ''' </summary>
    Public Sub HistoryAddHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer, ByVal type As Integer, ByVal ownerChange As Integer, ByVal unr As Integer, ByVal neighbours As Neighbours, ByVal attackType As Integer, ByVal info As String, Optional ByVal i11 As Integer = -1, Optional ByVal i12 As Integer = -1, Optional ByVal allowOwn As Boolean = False, Optional ByVal unknownText As String = "", Optional ByVal unseenText As String = "", Optional ByVal facing As Integer = -1)
        Dim r, i, lvl, force, sftype, his, depth As Integer
        Dim txt As String
        Dim hs As HistoryStepClass

        If x < 0 Or y < 0 Or map < 0 Or map > game.Data.MapCounter Then Exit Sub
        If x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Exit Sub
        For r = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(r).AI = False And (r <> reg Or allowOwn) Then
                If HistoryHexView(x, y, map, r, force, sftype, his, depth) Then
                    txt = info
                    If unr > -1 And unr <= game.Data.UnitCounter Then
                        lvl = CanWeSeeUnit(unr, r, x, y)
                        If lvl = 0 And unseenText <> "" Then txt = unseenText
                        If lvl = 1 And unknownText <> "" Then txt = unknownText
                    End If

                    hs = New HistoryStepClass
                    hs.StepNr = game.Data.StepNr
                    hs.Regime = reg
                    hs.X = x
                    hs.Y = y
                    hs.Map = map
                    hs.Force = force
                    hs.SFType = sftype
                    hs.Ownership = game.Data.MapObj(map).HexObj(x, y).Regime
                    hs.His = his
                    hs.Depth = depth
                    hs.InfoString = txt
                    hs.AttackOtherType = attackType
                    For i = 0 To 5
                        hs.AttackDirection(i) = -1
                        If Not IsNothing(neighbours) Then hs.AttackDirection(i) = neighbours.data(i)
                    Next
                    If IsNothing(neighbours) And facing > -1 And facing < 6 Then hs.AttackDirection(facing) = 1
                    If game.EditObj.HisLossCounter > -1 Then
                        hs.LossCounter = game.EditObj.HisLossCounter
                        ReDim hs.LossAttacker(hs.LossCounter)
                        ReDim hs.LossDEAD(hs.LossCounter)
                        ReDim hs.LossOK(hs.LossCounter)
                        ReDim hs.LossSFType(hs.LossCounter)
                        For i = 0 To hs.LossCounter
                            hs.LossAttacker(i) = game.EditObj.HisLossAttacker(i)
                            hs.LossDEAD(i) = game.EditObj.HisLossDEAD(i)
                            hs.LossOK(i) = game.EditObj.HisLossOK(i)
                            hs.LossSFType(i) = game.EditObj.HisLossSFType(i)
                        Next
                        hs.LossRegimeWin = game.EditObj.HisRegimeWon
                        hs.LossAttReg = game.EditObj.HisLossAttReg
                        hs.LossDefReg = game.EditObj.HisLossDefReg
                        hs.defenderBattleReport = game.EditObj.HisDefBattleReport
                    End If

                    game.Data.RegimeObj(r).HistoryStepCounter += 1
                    ReDim Preserve game.Data.RegimeObj(r).HistoryStep(game.Data.RegimeObj(r).HistoryStepCounter)
                    game.Data.RegimeObj(r).HistoryStep(game.Data.RegimeObj(r).HistoryStepCounter) = hs
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empties the history of regime reg and makes the map as it sees it now the starting picture
    ''' of the replay: per hex the owner (the last one seen for hexes out of sight), and in sight the
    ''' units as HistoryAddHex records them.
    ''' </summary>
    Public Sub ClearHistory(ByVal reg As Integer)
        Dim m, x, y, force, sftype, his, depth As Integer

        If reg < 0 Or reg > game.Data.RegimeCounter Then Exit Sub
        With game.Data.RegimeObj(reg)
            .HistoryStepCounter = -1
            ReDim .HistoryStep(0)
            ReDim .HistoryForce(game.Data.MapCounter)
            ReDim .HistorySFType(game.Data.MapCounter)
            ReDim .HistoryOwner(game.Data.MapCounter)
            ReDim .HistoryHis(game.Data.MapCounter)
            ReDim .HistoryDepth(game.Data.MapCounter)
            For m = 0 To game.Data.MapCounter
                .HistoryForce(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
                .HistorySFType(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
                .HistoryOwner(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
                .HistoryHis(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
                .HistoryDepth(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
                For x = 0 To game.Data.MapObj(m).MapWidth
                    For y = 0 To game.Data.MapObj(m).MapHeight
                        If HistoryHexView(x, y, m, reg, force, sftype, his, depth) Then
                            .HistoryOwner(m).Value(x, y) = game.Data.MapObj(m).HexObj(x, y).Regime
                        Else
                            .HistoryOwner(m).Value(x, y) = game.Data.MapObj(m).HexObj(x, y).LastReg(reg)
                        End If
                        .HistoryForce(m).Value(x, y) = force
                        .HistorySFType(m).Value(x, y) = sftype
                        .HistoryHis(m).Value(x, y) = his
                        .HistoryDepth(m).Value(x, y) = depth
                    Next
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' What regime r sees in hex (x, y, map), for HistoryAddHex and ClearHistory. False when r
    ''' has the hex out of sight (fog of war from round 1 on, recon below RuleVar 8, not its own
    ''' hex); force is then -9999, sftype and his -1 and depth 0. Otherwise depth counts the units
    ''' r sees there; force is the power of those seen at least partly (-1 when none is, -9999
    ''' when none is seen at all), sftype the type of the strongest subformation of the strongest
    ''' of them and his its historical unit when fully known.
    ''' </summary>
    Private Function HistoryHexView(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal r As Integer, ByRef force As Integer, ByRef sftype As Integer, ByRef his As Integer, ByRef depth As Integer) As Boolean
        Dim i, u, lvl, best, pts, sf, bestSf As Integer
        Dim known As Boolean

        force = -9999
        sftype = -1
        his = -1
        depth = 0
        If game.Data.FOWOn = False Or game.Data.Round < 1 Or game.Data.MapObj(map).HexObj(x, y).ReconPts(r) >= Math.Max(1, game.Data.RuleVar(8)) Or game.Data.MapObj(map).HexObj(x, y).Regime = r Then
            best = -1
            known = False
            For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
                u = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
                lvl = CanWeSeeUnit(u, r, x, y)
                If lvl > 0 Then
                    depth += 1
                    If force = -9999 Then force = -1
                    If lvl >= 2 Then
                        pts = GetPowerPtsAbsolute(u)
                        If known = False Then force = 0
                        known = True
                        force += pts
                        If pts > best Then
                            best = pts
                            bestSf = -1
                            For sf = 0 To game.Data.UnitObj(u).SFCount
                                If bestSf = -1 Then
                                    bestSf = game.Data.UnitObj(u).SFList(sf)
                                ElseIf game.Data.SFObj(game.Data.UnitObj(u).SFList(sf)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(u).SFList(sf)).Type).PowerPts > game.Data.SFObj(bestSf).Qty * game.Data.SFTypeObj(game.Data.SFObj(bestSf).Type).PowerPts Then
                                    bestSf = game.Data.UnitObj(u).SFList(sf)
                                End If
                            Next
                            If bestSf > -1 Then sftype = game.Data.SFObj(bestSf).Type Else sftype = -1
                            If lvl >= 3 Then his = game.Data.UnitObj(u).Historical Else his = -1
                        End If
                    End If
                End If
            Next
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes every play of action card card from the card history of regime reg.
    ''' </summary>
    Public Sub RemoveHistoryActionCard(ByVal reg As Integer, ByVal card As Integer)
        Dim i, j As Integer

        If reg < 0 Or reg > game.Data.RegimeCounter Then Exit Sub
        With game.Data.RegimeObj(reg)
            For i = .ActionCardHistoryCounter To 0 Step -1
                If .ActionCardHistory(i) = card Then
                    For j = i To .ActionCardHistoryCounter - 1
                        .ActionCardHistory(j) = .ActionCardHistory(j + 1)
                        .ActionCardHistoryRound(j) = .ActionCardHistoryRound(j + 1)
                    Next
                    .ActionCardHistoryCounter -= 1
                    If .ActionCardHistoryCounter > -1 Then
                        ReDim Preserve .ActionCardHistory(.ActionCardHistoryCounter)
                        ReDim Preserve .ActionCardHistoryRound(.ActionCardHistoryCounter)
                    End If
                End If
            Next
        End With
    End Sub


    '----------------------------------------------------------------------------------------------
    ' Production, upgrades, structural damage and small map helpers
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' The answer of CanProduceItem: result True when the item may be produced.
    ''' </summary>
    Public Structure ProduceCheck
        Public result As Boolean
    End Structure

    ''' <summary>
    ''' Makes EditObj.TempString2 anew for every map, every hex holding startValue.
    ''' </summary>
    Public Sub RedimTempString2(ByVal startValue As String)
        Dim m, x, y As Integer

        ReDim game.EditObj.TempString2(game.Data.MapCounter)
        For m = 0 To game.Data.MapCounter
            game.EditObj.TempString2(m) = New MapMatrix2String(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    game.EditObj.TempString2(m).Value(x, y) = startValue
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets the line-of-sight value (HexClass.MaxLos) of every hex of every map to startValue.
    ''' </summary>
    Public Sub RedimTempLosValue(ByVal startValue As Integer)
        Dim m, x, y As Integer

        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    game.Data.MapObj(m).HexObj(x, y).MaxLos = startValue
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Whether location loc may produce item type item for regime reg: the location type must
    ''' allow the item's group, the item the people group of the location's people (or of
    ''' peopleOverride), a regime-specific item must be reg's, and, unless ignoreResearch, reg must
    ''' have every research field the item needs. With checkBlocks an item is also refused when
    ''' another item that replaces it (Blocks = item) can be produced there.
    ''' </summary>
    Public Function CanProduceItem(ByVal loc As Integer, ByVal reg As Integer, ByVal item As Integer, Optional ByVal peopleOverride As Integer = -1, Optional ByVal ignoreResearch As Boolean = False, Optional ByVal checkBlocks As Boolean = True) As ProduceCheck
        Dim r As ProduceCheck
        Dim ppl, i As Integer

        r.result = False
        If loc < 0 Or loc > game.Data.LocCounter Then Return r
        If item < 0 Or item > game.Data.ItemTypeCounter Then Return r
        If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).ItemGroup(game.Data.ItemTypeObj(item).ItemGroup) = False Then Return r
        ppl = game.Data.LocObj(loc).People
        If peopleOverride > -1 Then ppl = peopleOverride
        If ppl > -1 And ppl <= game.Data.PeopleCounter Then
            If game.Data.ItemTypeObj(item).PeopleGroup(game.Data.PeopleObj(ppl).PeopleGroup) = False Then Return r
        End If
        If game.Data.ItemTypeObj(item).RegimeSpecific > -1 And game.Data.ItemTypeObj(item).RegimeSpecific <> reg Then Return r
        If ignoreResearch = False And reg > -1 Then
            For i = 0 To 4
                If game.Data.ItemTypeObj(item).ResFieldNeeded(i) > -1 Then
                    If game.Data.RegimeObj(reg).ResField(game.Data.ItemTypeObj(item).ResFieldNeeded(i)) = False Then Return r
                End If
            Next
        End If
        If checkBlocks Then
            For i = 0 To game.Data.ItemTypeCounter
                If i <> item And game.Data.ItemTypeObj(i).Blocks = item Then
                    If CanProduceItem(loc, reg, i, peopleOverride, ignoreResearch, False).result Then Return r
                End If
            Next
        End If
        r.result = True
        Return r
    End Function

    ''' <summary>
    ''' Whether location loc produces for regime reg: its hex must be reg's and the location's
    ''' people must produce for the people group of reg (PeopleClass.ProdMod above 0).
    ''' </summary>
    Public Function CanLocProduce(ByVal loc As Integer, ByVal reg As Integer) As Boolean
        Dim ppl, grp As Integer

        If loc < 0 Or loc > game.Data.LocCounter Or reg < 0 Then Return False
        If game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime <> reg Then Return False
        ppl = game.Data.LocObj(loc).People
        If ppl < 0 Or ppl > game.Data.PeopleCounter Then Return True
        If game.Data.RegimeObj(reg).People < 0 Or game.Data.RegimeObj(reg).People > game.Data.PeopleCounter Then Return True
        grp = game.Data.PeopleObj(game.Data.RegimeObj(reg).People).PeopleGroup
        If game.Data.PeopleObj(ppl).ProdMod(grp) > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Whether subformation sf of unit unr can be upgraded to its type's UpgradeToo: the new type
    ''' must exist and differ, with freeOnly the upgrade must cost nothing, and an item producing the
    ''' new type must be open to the unit's regime (its own or no regime, all research present).
    ''' </summary>
    Public Function CanUpgrade(ByVal sf As Integer, ByVal unr As Integer, ByVal freeOnly As Boolean) As Boolean
        Dim tp, newTp, reg, i, j As Integer
        Dim found, ok As Boolean

        tp = game.Data.SFObj(sf).Type
        newTp = game.Data.SFTypeObj(tp).UpgradeToo
        If newTp < 0 Or newTp > game.Data.SFTypeCounter Or newTp = tp Then Return False
        If freeOnly And game.Data.SFTypeObj(tp).UpgradeCost > 0 Then Return False
        reg = game.Data.UnitObj(unr).Regime
        found = False
        For i = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(i).IsSFType = newTp Then
                found = True
                ok = True
                If game.Data.ItemTypeObj(i).RegimeSpecific > -1 And game.Data.ItemTypeObj(i).RegimeSpecific <> reg Then ok = False
                If reg > -1 Then
                    For j = 0 To 4
                        If game.Data.ItemTypeObj(i).ResFieldNeeded(j) > -1 Then
                            If game.Data.RegimeObj(reg).ResField(game.Data.ItemTypeObj(i).ResFieldNeeded(j)) = False Then ok = False
                        End If
                    Next
                End If
                If ok Then Return True
            End If
        Next
        Return Not found
    End Function

    ''' <summary>
    ''' Supply points it costs to upgrade qty of subformation sfnr of unit unr: the type's
    ''' UpgradeCost (production points) per item over RuleVar(77) production points per supply
    ''' point.
    ''' </summary>
    Public Function CanUpgradeCost(ByVal sfnr As Integer, ByVal unr As Integer, ByVal qty As Integer) As Integer
        Dim cost As Integer

        cost = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost * qty
        If game.Data.RuleVar(77) > 0 Then cost = CInt(cost / game.Data.RuleVar(77))
        Return cost
    End Function

    ''' <summary>
    ''' Replaces every item location loc produces by the newest item that replaces it (Blocks) and
    ''' that the owner of its hex can produce there, following chains of replacements.
    ''' </summary>
    Public Sub UpgradeProduction(ByVal loc As Integer)
        Dim slot, i, reg, item, tries As Integer
        Dim changed As Boolean

        If loc < 0 Or loc > game.Data.LocCounter Then Exit Sub
        reg = game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime
        If reg < 0 Then reg = game.Data.Turn
        For slot = 0 To 3
            tries = 0
            changed = True
            Do While changed And tries <= game.Data.ItemTypeCounter
                changed = False
                tries += 1
                item = game.Data.LocObj(loc).Production(slot)
                If item > -1 Then
                    For i = 0 To game.Data.ItemTypeCounter
                        If i <> item And game.Data.ItemTypeObj(i).Blocks = item Then
                            If CanProduceItem(loc, reg, i, -1, False, False).result Then
                                game.Data.LocObj(loc).Production(slot) = i
                                changed = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Takes dmg structural points from the location of hex (x, y, map) unless its type is
    ''' invincible. At 0 points it is destroyed when allowDestroy and its type says so
    ''' (OnDestructLT above -1 changes the landscape, -2 keeps it), else it is left at 0.
    ''' </summary>
    Public Sub DoStrucPtsDammage(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dmg As Integer, ByVal allowDestroy As Boolean, ByVal b6 As Boolean, ByVal i7 As Integer)
        Dim loc, lt As Integer

        If x < 0 Or y < 0 Or dmg <= 0 Then Exit Sub
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        If loc < 0 Then Exit Sub
        lt = game.Data.LocObj(loc).Type
        If game.Data.LocTypeObj(lt).Invincible Then Exit Sub
        game.Data.LocObj(loc).StructuralPts -= dmg
        If game.Data.LocObj(loc).StructuralPts < 1 Then
            If allowDestroy And game.Data.LocTypeObj(lt).OnDestructLT > -1 Then
                game.Data.MapObj(map).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(lt).OnDestructLT
                game.Data.MapObj(map).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(lt).OnDestructSpriteNr
                game.Data.RemoveLoc(loc)
            ElseIf allowDestroy And game.Data.LocTypeObj(lt).OnDestructLT = -2 Then
                game.Data.RemoveLoc(loc)
            Else
                game.Data.LocObj(loc).StructuralPts = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the research cost factor of the game from the research setting: ResMod percent, or
    ''' normal cost when it is not set.
    ''' </summary>
    Public Sub DoResMod()
        If game.Data.ResMod > 0 Then
            game.Data.ResCostMod = game.Data.ResMod / 100
        Else
            game.Data.ResCostMod = 1
        End If
    End Sub

    ''' <summary>
    ''' Seeds Rnd from unit unr, value, the game, the round and the regime looking, so the random
    ''' estimates shown of a partly seen unit stay the same each time they are drawn in a turn.
    ''' </summary>
    Public Sub RandomizeForUnit(ByVal unr As Integer, ByVal value As Integer)
        Rnd(-1)
        Randomize(CDbl(unr) * 7919 + CDbl(value) * 104729 + CDbl(game.Data.Round) * 31 + CDbl(game.Data.Turn) * 1009 + CDbl(game.Data.GameID Mod 100000))
    End Sub

    ''' <summary>
    ''' Gives hex (x, y, map) a random sprite among the sprites of its landscape type that share the
    ''' random group (BasicSpriteRandom above -1) of its present sprite.
    ''' </summary>
    Public Sub RandomizeHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        Dim lt, spr, grp, i, cnt, pick As Integer

        If x < 0 Or y < 0 Then Exit Sub
        lt = game.Data.MapObj(map).HexObj(x, y).LandscapeType
        spr = game.Data.MapObj(map).HexObj(x, y).SpriteNr
        If lt < 0 OrElse spr < 0 OrElse spr > game.Data.LandscapeTypeObj(lt).BasicSpriteCounter Then Exit Sub
        grp = game.Data.LandscapeTypeObj(lt).BasicSpriteRandom(spr)
        If grp < 0 Then Exit Sub
        cnt = 0
        For i = 0 To game.Data.LandscapeTypeObj(lt).BasicSpriteCounter
            If game.Data.LandscapeTypeObj(lt).BasicSpriteRandom(i) = grp Then cnt += 1
        Next
        pick = CInt(Int(Rnd() * cnt))
        For i = 0 To game.Data.LandscapeTypeObj(lt).BasicSpriteCounter
            If game.Data.LandscapeTypeObj(lt).BasicSpriteRandom(i) = grp Then
                If pick = 0 Then
                    game.Data.MapObj(map).HexObj(x, y).SpriteNr = i
                    Exit Sub
                End If
                pick -= 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' How far the troops of unit unr are from those of unit predef: the sum over all SF types of
    ''' the difference in power points (Qty * PowerPts). 0 means the same make-up.
    ''' </summary>
    Public Function PowerPointsDifferent(ByVal unr As Integer, ByVal predef As Integer) As Integer
        Dim pow() As Integer
        Dim i, sf, total As Integer

        ReDim pow(game.Data.SFTypeCounter)
        If unr > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sf = game.Data.UnitObj(unr).SFList(i)
                pow(game.Data.SFObj(sf).Type) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts
            Next
        End If
        If predef > -1 Then
            For i = 0 To game.Data.UnitObj(predef).SFCount
                sf = game.Data.UnitObj(predef).SFList(i)
                pow(game.Data.SFObj(sf).Type) -= game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts
            Next
        End If
        total = 0
        For i = 0 To game.Data.SFTypeCounter
            total += Math.Abs(pow(i))
        Next
        Return total
    End Function


    '----------------------------------------------------------------------------------------------
    ' Can a unit move or attack
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' True when unit unr can move: it has troops, every subformation has a move type and, unless
    ''' ignoreAp, all of them have action points left.
    ''' </summary>
    Public Function CanUnitMove(ByVal unr As Integer, ByVal ignoreAp As Boolean) As Boolean
        Dim i, sf, mt As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Return False
        If game.Data.UnitObj(unr).SFCount < 0 Then Return False
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            mt = game.Data.SFObj(sf).MoveType
            If mt = -1 Then mt = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType
            If mt < 0 Then Return False
        Next
        If ignoreAp = False And GetLowestAp(unr, False) < 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' True when the counter of unit nr is drawn as still able to move this turn (CanUnitMove with
    ''' action points).
    ''' </summary>
    Public Function CanUnitMove2(ByVal nr As Integer) As Boolean
        Return CanUnitMove(nr, False)
    End Function

    ''' <summary>
    ''' True when unit unr can make a move now: it is on the map, can move (CanUnitMove) and,
    ''' unless ignoreFuel, has the fuel for one step: its own Fuel with unit-based fuel (RuleVar
    ''' 435), else the regime stock of each fuel type its troops use.
    ''' </summary>
    Public Function CanUnitMoveFreeCheck(ByVal unr As Integer, ByVal ignoreFuel As Boolean) As Boolean
        Dim i, sf, tp, need, total, slot As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Return False
        If game.Data.UnitObj(unr).X < 0 Then Return False
        If CanUnitMove(unr, False) = False Then Return False
        If ignoreFuel Then Return True
        total = 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).FuelForMove > 0 And game.Data.SFTypeObj(tp).FuelRegimeVar > -1 Then
                need = game.Data.SFTypeObj(tp).FuelForMove * game.Data.SFObj(sf).Qty
                If game.Data.RuleVar(435) > 0 Then
                    If game.Data.UnitObj(unr).moveMode = 1 Then need = CInt(Math.Ceiling(need / 2))
                    total += need
                Else
                    slot = game.Data.SFTypeObj(tp).FuelRegimeVar
                    If game.Data.RuleVar(949) > 0 Then slot = GetFuelSlot949(slot, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
                    If slot > -1 Then
                        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(slot) < need Then Return False
                    End If
                End If
            End If
        Next
        If game.Data.RuleVar(435) > 0 And total > game.Data.UnitObj(unr).Fuel Then Return False
        Return True
    End Function

    ''' <summary>
    ''' True when unit unr can take part in a land attack on hex target (map 0): it stands next to
    ''' it, has land troops with action points left and the hex holds visible hostile units or is
    ''' owned by a regime at war with it.
    ''' </summary>
    Public Function CanDoLandAttack(ByVal unr As Integer, ByVal target As Coordinate) As Boolean
        Dim reg, hexReg As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Return False
        If game.Data.UnitObj(unr).X < 0 Or game.Data.UnitObj(unr).OnBoard > -1 Or game.Data.UnitObj(unr).PreDef > -1 Then Return False
        If target.x < 0 Or target.y < 0 Then Return False
        If game.Data.UnitObj(unr).Map <> 0 Then Return False
        If Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, target.x, target.y, 0) <> 1 Then Return False
        If HasUnitlandSF(unr) = False Then Return False
        If GetLowestAp(unr, True) < 1 Then Return False
        If IsHexSea(target.x, target.y, 0) And HasUnitNavySF(unr) = False Then Return False
        reg = game.Data.UnitObj(unr).Regime
        hexReg = game.Data.MapObj(0).HexObj(target.x, target.y).Regime
        If VisibleEnemyUnitsInHex(target.x, target.y, 0, reg, False, False, False) Then Return True
        If hexReg > -1 And IsHostileNotSelf(reg, hexReg) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True when unit unr can bombard hex target (map 0): a non-air subformation with action points
    ''' left has an artillery range (ArtRange) of at least the distance, which is 1 or more, and the
    ''' hex holds visible hostile units. atPlannedHex measures from the unit's planned position
    ''' (TempX, TempY) of the AI instead of where it stands.
    ''' </summary>
    Public Function CanDoArtAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal atPlannedHex As Boolean) As Boolean
        Return CanFireAtRange(unr, target, atPlannedHex, False)
    End Function

    ''' <summary>
    ''' As CanDoArtAttack for direct fire at range (SFTypeClass.directRange).
    ''' </summary>
    Public Function CanDoDirectAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal atPlannedHex As Boolean) As Boolean
        Return CanFireAtRange(unr, target, atPlannedHex, True)
    End Function

    ''' <summary>
    ''' CanDoArtAttack, measured with the directRange of the subformations when direct is set and
    ''' with their ArtRange otherwise.
    ''' </summary>
    Private Function CanFireAtRange(ByVal unr As Integer, ByVal target As Coordinate, ByVal atPlannedHex As Boolean, ByVal direct As Boolean) As Boolean
        Dim i, sf, tp, x, y, dist, range As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Return False
        If game.Data.UnitObj(unr).X < 0 Or game.Data.UnitObj(unr).OnBoard > -1 Or game.Data.UnitObj(unr).PreDef > -1 Then Return False
        If target.x < 0 Or target.y < 0 Then Return False
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        If atPlannedHex And game.Data.UnitObj(unr).TempX > -1 Then
            x = game.Data.UnitObj(unr).TempX
            y = game.Data.UnitObj(unr).TempY
        End If
        dist = Distance(x, y, 0, target.x, target.y, 0)
        If dist < 1 Then Return False
        If VisibleEnemyUnitsInHex(target.x, target.y, 0, game.Data.UnitObj(unr).Regime, False, False, False) = False Then Return False
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If direct Then range = game.Data.SFTypeObj(tp).directRange Else range = game.Data.SFTypeObj(tp).ArtRange
            If game.Data.SFTypeObj(tp).Theater < 2 And range >= dist And game.Data.SFObj(sf).Ap > 0 And game.Data.SFObj(sf).Qty > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when unit unr can fly a strike on hex target (map 0): it has air troops whose action
    ''' points and readiness reach that far (GetUnitAirRangeInHex) and the hex holds visible hostile
    ''' units or is owned by a regime at war with it.
    ''' </summary>
    Public Function CanDoAirStrike(ByVal unr As Integer, ByVal target As Coordinate) As Boolean
        Dim reg, hexReg, dist As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Return False
        If game.Data.UnitObj(unr).X < 0 Or game.Data.UnitObj(unr).PreDef > -1 Then Return False
        If target.x < 0 Or target.y < 0 Then Return False
        If HasUnitAirSF(unr) = False Then Return False
        dist = Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, target.x, target.y, 0)
        If dist > GetUnitAirRangeInHex(unr) Then Return False
        reg = game.Data.UnitObj(unr).Regime
        hexReg = game.Data.MapObj(0).HexObj(target.x, target.y).Regime
        If VisibleEnemyUnitsInHex(target.x, target.y, 0, reg, False, False, False) Then Return True
        If hexReg > -1 And IsHostileNotSelf(reg, hexReg) Then Return True
        Return False
    End Function


    '----------------------------------------------------------------------------------------------
    ' Roads and bridges
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Whether hex (x, y, map) may be added to the road plan list of unit unr (-1 for none): roads
    ''' must be buildable (RuleVar 32 above -1), the hex a land hex whose landscape takes roads,
    ''' owned by the unit's regime (the regime in turn without a unit) and not yet in the plan. The
    ''' first hex lies at or next to the unit, every further one next to the last planned hex, and
    ''' the engineer points of the unit must pay for all new road sides of the plan.
    ''' </summary>
    Public Function CanAddRoadToHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unr As Integer, ByVal list As CoordList) As Boolean
        Dim reg, i, cost, lt As Integer

        If game.Data.RuleVar(32) < 0 Then Return False
        If x < 0 Or y < 0 Or map < 0 Then Return False
        lt = game.Data.MapObj(map).HexObj(x, y).LandscapeType
        If game.Data.LandscapeTypeObj(lt).CanBuildRoad = False Or game.Data.LandscapeTypeObj(lt).IsSea Then Return False
        reg = game.Data.Turn
        If unr > -1 Then reg = game.Data.UnitObj(unr).Regime
        If game.Data.MapObj(map).HexObj(x, y).Regime <> reg Then Return False
        If IsNothing(list) Then list = New CoordList
        If list.Exists(x, y, map) Then Return False
        If list.counter > -1 Then
            If list.coord(list.counter).map <> map Then Return False
            If Distance(list.coord(list.counter).x, list.coord(list.counter).y, map, x, y, map) <> 1 Then Return False
        ElseIf unr > -1 Then
            If game.Data.UnitObj(unr).Map <> map Then Return False
            If Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, map, x, y, map) > 1 Then Return False
        End If
        If unr > -1 Then
            cost = 0
            For i = 1 To list.counter
                cost += game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(list.coord(i).map).HexObj(list.coord(i).x, list.coord(i).y).LandscapeType).RoadCostModifier
            Next
            If list.counter > -1 Then cost += game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(lt).RoadCostModifier
            If cost > GetUnitEP(unr) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Whether unit unr can bridge the river on side (0-5) of hex (x, y, map): there is a river and
    ''' no whole bridge on that side, both hexes are land, with RuleVar(320) both hexes already have
    ''' a road, and unless RuleVar(483) no hostile unit stands on the far side.
    ''' </summary>
    Public Function CanConstructBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal side As Integer) As Boolean
        Dim far As Coordinate
        Dim reg As Integer

        If x < 0 Or y < 0 Or side < 0 Or side > 5 Then Return False
        If game.Data.MapObj(map).HexObj(x, y).RiverType(side) < 0 Then Return False
        If game.Data.MapObj(map).HexObj(x, y).Bridge(side) And game.Data.MapObj(map).HexObj(x, y).BridgeType(side) <= 0 Then Return False
        far = HexNeighbourSameMap(x, y, map, side + 1)
        If far.onmap = False Then Return False
        If IsHexSea(x, y, map) Or IsHexSea(far.x, far.y, map) Then Return False
        If game.Data.RuleVar(320) > 0 Then
            If HasHexRoad(x, y, map) = False Or HasHexRoad(far.x, far.y, map) = False Then Return False
        End If
        If game.Data.RuleVar(483) < 1 Then
            reg = game.Data.Turn
            If unr > -1 Then reg = game.Data.UnitObj(unr).Regime
            If VisibleEnemyUnitsInHex(far.x, far.y, map, reg, True, False, False) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Marks in EditObj.TempValue (9999 elsewhere) with 0 the neighbours of hex (x, y, map) that
    ''' unit unr can build a road or bridge to: a bridge where the side has a river
    ''' (CanConstructBridge), else a new road (RuleVar 32) where there is none, or an upgrade of a
    ''' road of type RuleVar(821) to RuleVar(820), with both landscapes taking roads.
    ''' </summary>
    Public Sub InfraHexHighlight(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unr As Integer)
        Dim side, rt As Integer
        Dim far As Coordinate
        Dim ok As Boolean

        RedimTempValue(9999)
        If x < 0 Or y < 0 Then Exit Sub
        For side = 0 To 5
            far = HexNeighbourSameMap(x, y, map, side + 1)
            If far.onmap Then
                ok = False
                If game.Data.MapObj(map).HexObj(x, y).RiverType(side) > -1 Then
                    ok = CanConstructBridge(unr, x, y, map, side)
                ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).CanBuildRoad And game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(far.x, far.y).LandscapeType).CanBuildRoad Then
                    rt = game.Data.MapObj(map).HexObj(x, y).RoadType(side)
                    If rt = -1 And game.Data.RuleVar(32) > -1 Then ok = True
                    If rt > -1 And rt = game.Data.RuleVar(821) And game.Data.RuleVar(820) > -1 Then ok = True
                End If
                If ok Then game.EditObj.TempValue(map).Value(far.x, far.y) = 0
            End If
        Next
    End Sub


    '----------------------------------------------------------------------------------------------
    ' Map view, selection and unit cycling
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Centres the map view (game.CornerX, CornerY) on hex (x, y) of the selected map, or on the
    ''' selected hex when x is -1. With onlyWhenOutOfView the view is left alone while the hex is
    ''' already well inside it. The view holds ScreenWidth / (30 * (Zoom + 2)) columns and
    ''' ScreenHeight / (24 * (Zoom + 2)) rows; it wraps on looping maps and stops at the edges of
    ''' others.
    ''' </summary>
    Public Sub SetcornerXY2(ByVal x As Integer, ByVal y As Integer, ByVal onlyWhenOutOfView As Boolean)
        Dim cols, rows, map, w, h, rx As Integer

        If x = -1 Then
            x = game.SelectX
            y = game.SelectY
        End If
        If x < 0 Or y < 0 Then Exit Sub
        map = game.EditObj.MapSelected
        If map < 0 Or map > game.Data.MapCounter Then map = 0
        w = game.Data.MapObj(map).MapWidth
        h = game.Data.MapObj(map).MapHeight
        cols = CInt(Int(game.ScreenWidth / (30 * (game.EditObj.Zoom + 2))))
        rows = CInt(Int(game.ScreenHeight / (24 * (game.EditObj.Zoom + 2))))
        If cols < 1 Then cols = 1
        If rows < 1 Then rows = 1
        If onlyWhenOutOfView Then
            rx = x - game.CornerX
            If game.Data.MapObj(map).MapLoop And rx < 0 Then rx += w + 1
            If rx >= 2 And rx <= cols - 3 And y - game.CornerY >= 2 And y - game.CornerY <= rows - 3 Then Exit Sub
        End If
        game.CornerX = x - CInt(Int(cols / 2))
        game.CornerY = y - CInt(Int(rows / 2))
        If game.Data.MapObj(map).MapLoop Then
            If game.CornerX < 0 Then game.CornerX += w + 1
            If game.CornerX > w Then game.CornerX -= w + 1
        Else
            If game.CornerX > w - cols + 2 Then game.CornerX = w - cols + 2
            If game.CornerX < 0 Then game.CornerX = 0
        End If
        If game.CornerY > h - rows + 4 Then game.CornerY = h - rows + 4
        If game.CornerY < 0 Then game.CornerY = 0
    End Sub

    ''' <summary>
    ''' Where the view opens for regime reg at the start of its turn: on its highest HQ (the one
    ''' with the highest historical type), else on its first unit on the map, else on its first
    ''' hex. Nothing is selected.
    ''' </summary>
    Public Sub SetInitialXY(ByVal reg As Integer)
        Dim u, best, bestType, tp, m, x, y As Integer

        best = -1
        bestType = -2
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = reg And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).PreDef = -1 Then
                tp = -1
                If game.Data.UnitObj(u).IsHQ Then
                    tp = 0
                    If game.Data.UnitObj(u).Historical > -1 Then tp = game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).Type
                End If
                If tp > bestType Then
                    bestType = tp
                    best = u
                End If
            End If
        Next
        game.EditObj.UnitSelected = -1
        If best > -1 Then
            game.EditObj.MapSelected = game.Data.UnitObj(best).Map
            game.SelectX = game.Data.UnitObj(best).X
            game.SelectY = game.Data.UnitObj(best).Y
        Else
            For m = 0 To game.Data.MapCounter
                For x = 0 To game.Data.MapObj(m).MapWidth
                    For y = 0 To game.Data.MapObj(m).MapHeight
                        If game.Data.MapObj(m).HexObj(x, y).Regime = reg Then
                            game.EditObj.MapSelected = m
                            game.SelectX = x
                            game.SelectY = y
                            SetcornerXY2(-1, -1, False)
                            Exit Sub
                        End If
                    Next
                Next
            Next
        End If
        SetcornerXY2(-1, -1, False)
    End Sub

    ''' <summary>
    ''' Gives every unit on the map of unit unr's regime that has no place in the unit cycle yet
    ''' (cycleOrder 0) the next places, column by column from the left of the map. A negative
    ''' cycleOrder marks a unit taken out of the cycle.
    ''' </summary>
    Public Sub SetCycleOrder(ByVal unr As Integer)
        Dim reg, u, top, x, y, m, i As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        reg = game.Data.UnitObj(unr).Regime
        top = 0
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = reg And Math.Abs(game.Data.UnitObj(u).cycleOrder) > top Then top = Math.Abs(game.Data.UnitObj(u).cycleOrder)
        Next
        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    For i = 0 To game.Data.MapObj(m).HexObj(x, y).UnitCounter
                        u = game.Data.MapObj(m).HexObj(x, y).UnitList(i)
                        If game.Data.UnitObj(u).Regime = reg And game.Data.UnitObj(u).cycleOrder = 0 Then
                            top += 1
                            game.Data.UnitObj(u).cycleOrder = top
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' The next (forward) or previous unit after unit unr in the cycle of its regime (the regime
    ''' in turn when unr is -1): own units on the map, not carried, with a positive cycleOrder,
    ''' wrapping round at the end. -1 when there is none.
    ''' </summary>
    Public Function NextCycleUnit(ByVal unr As Integer, ByVal forward As Boolean) As Integer
        Dim reg, cur, u, best, bestOrder, first, firstOrder, ord As Integer

        reg = game.Data.Turn
        cur = 0
        If unr > -1 And unr <= game.Data.UnitCounter Then
            reg = game.Data.UnitObj(unr).Regime
            If game.Data.UnitObj(unr).cycleOrder = 0 Then SetCycleOrder(unr)
            cur = Math.Abs(game.Data.UnitObj(unr).cycleOrder)
        End If
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = reg And game.Data.UnitObj(u).cycleOrder = 0 And game.Data.UnitObj(u).X > -1 Then
                SetCycleOrder(u)
                Exit For
            End If
        Next
        best = -1
        first = -1
        For u = 0 To game.Data.UnitCounter
            If u <> unr And game.Data.UnitObj(u).Regime = reg And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).OnBoard = -1 Then
                ord = game.Data.UnitObj(u).cycleOrder
                If ord > 0 Then
                    If forward Then
                        If ord > cur And (best = -1 Or ord < bestOrder) Then
                            best = u
                            bestOrder = ord
                        End If
                        If first = -1 Or ord < firstOrder Then
                            first = u
                            firstOrder = ord
                        End If
                    Else
                        If (ord < cur Or cur = 0) And (best = -1 Or ord > bestOrder) Then
                            best = u
                            bestOrder = ord
                        End If
                        If first = -1 Or ord > firstOrder Then
                            first = u
                            firstOrder = ord
                        End If
                    End If
                End If
            End If
        Next
        If best > -1 Then Return best
        Return first
    End Function

    ''' <summary>
    ''' Puts label text of type (0 to 10) on hex (x, y, map) as its first label. Without overwrite
    ''' a hex that has a first label keeps it.
    ''' </summary>
    Public Sub MakeSpecificAutoLabels(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal type As Integer, ByVal text As String, ByVal overwrite As Boolean)
        If x < 0 Or y < 0 Or map < 0 Or map > game.Data.MapCounter Then Exit Sub
        If x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Exit Sub
        If overwrite = False And Len(game.Data.MapObj(map).HexObj(x, y).LabelText1) > 0 Then Exit Sub
        game.Data.MapObj(map).HexObj(x, y).LabelText1 = text
        game.Data.MapObj(map).HexObj(x, y).LabelType1 = type
    End Sub

    ''' <summary>
    ''' The unit a click on hex (x, y, map) selects, -1 for none. Only units the regime in turn can
    ''' see count, and with alsoOthers False only its own. A click on a new hex gives the first of
    ''' them; a repeated left click on the same hex gives the one after the selected unit, wrapping
    ''' round; a right click (button 2) keeps the selected unit when it is in the hex. offX and
    ''' offY, the click position inside the hex, do not change the choice.
    ''' </summary>
    Public Function ClickOnHexGivesUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal newHex As Boolean, ByVal button As Integer, ByVal offX As Integer, ByVal offY As Integer, Optional ByVal b8 As Boolean = False, Optional ByVal alsoOthers As Boolean = True) As Integer
        Dim i, u, first, cur, pos As Integer
        Dim list As New SimpleList

        If x < 0 Or y < 0 Or map < 0 Or map > game.Data.MapCounter Then Return -1
        If x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Return -1
        first = -1
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            If game.Data.UnitObj(u).Regime = game.Data.Turn Or (alsoOthers And CanWeSeeUnit(u, game.Data.Turn, x, y) > 0) Then
                list.Add(u, 1, 0, 0, 0, 0, 0, False, False)
            End If
        Next
        If list.Counter = -1 Then Return -1
        cur = game.EditObj.UnitSelected
        pos = -1
        For i = 0 To list.Counter
            If list.Id(i) = cur Then pos = i
        Next
        If newHex Or pos = -1 Then Return list.Id(0)
        If button = 2 Then Return cur
        pos += 1
        If pos > list.Counter Then pos = 0
        Return list.Id(pos)
    End Function

    ''' <summary>
    ''' Adds to mouse-over text the encyclopedia entries (string list of RuleVar 951: column 0 the
    ''' search text, 1 the title, 2 the text) whose search text occurs in it, each as a paragraph
    ''' "TITLE: text". The entry of key itself (or "{profile}" + key) is left out.
    ''' </summary>
    Public Function CustomMouseOverLookups(ByVal text As String, ByVal key As String) As String
        Dim sl, r As Integer
        Dim search, result As String

        If game.Data.RuleVar(951) < 1 Then Return text
        sl = GetStringListByID(CInt(game.Data.RuleVar(951)))
        If sl < 0 Then Return text
        result = text
        For r = 0 To game.Data.StringListObj(sl).Length
            search = game.Data.StringListObj(sl).Data(r, 0)
            If Len(search) > 2 And search <> key And search <> "{profile}" & key Then
                If InStr(text, search, CompareMethod.Text) > 0 Then
                    If game.Data.StringListObj(sl).Width >= 2 Then
                        result &= vbCrLf & vbCrLf & UCase(game.Data.StringListObj(sl).Data(r, 1)) & ": " & game.Data.StringListObj(sl).Data(r, 2)
                    End If
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Front zones (RuleVar 983): whether unit unr at (x, y) on map 0 stands in the front zone of
    ''' its command: the zone number of the hex (area slot RuleVar 960) must be 0 or that of the
    ''' hex of its HQ up the chain of historical type RuleVar(984) (5 to 9; below 5 its direct HQ).
    ''' True when the rule is off or there is no such HQ.
    ''' </summary>
    Public Function CheckIfInCorrectFrontzone(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim slot, hq, zone, tries As Integer

        If game.Data.RuleVar(983) < 1 Then Return True
        If unr < 0 Or unr > game.Data.UnitCounter Then Return True
        If x < 0 Or y < 0 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return True
        slot = CInt(game.Data.RuleVar(960))
        If slot < 0 Or slot > 9 Then slot = 0
        zone = game.Data.MapObj(0).HexObj(x, y).AreaCode(slot)
        If zone = 0 Then Return True
        hq = game.Data.UnitObj(unr).HQ
        If game.Data.RuleVar(984) >= 5 Then
            tries = 0
            Do While hq > -1 And tries < 100
                If game.Data.UnitObj(hq).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).Type = game.Data.RuleVar(984) Then Exit Do
                End If
                hq = game.Data.UnitObj(hq).HQ
                tries += 1
            Loop
            If tries >= 100 Then hq = -1
        End If
        If hq < 0 Then Return True
        If game.Data.UnitObj(hq).X < 0 Then Return True
        Return game.Data.MapObj(0).HexObj(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y).AreaCode(slot) = zone
    End Function


    '----------------------------------------------------------------------------------------------
    ' Attack stacks, combat preview, losses on the way and hex strength
    '----------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Artillery stack points (GetUnitartStackPts) of the units chosen in EditObj.TempUnitList.
    ''' </summary>
    Public Function CurrentAttackStackart() As Integer
        Dim i, pts As Integer

        pts = 0
        If IsNothing(game.EditObj.TempUnitList) Then Return 0
        For i = 0 To game.EditObj.TempUnitList.counter
            If game.EditObj.TempUnitList.unr(i) > -1 Then pts += GetUnitartStackPts(game.EditObj.TempUnitList.unr(i))
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Stack points a land attack on EditObj.TargetX, TargetY by the units in EditObj.TempUnitList
    ''' may hold at full strength, as CombatClass counts it: RuleVar(31) per hexside the attack comes
    ''' from, counting at least 2 sides.
    ''' </summary>
    Public Function maxAttackStack() As Integer
        Dim sides As New Neighbours
        Dim i, u, f, cnt As Integer

        cnt = 0
        If Not IsNothing(game.EditObj.TempUnitList) Then
            For i = 0 To game.EditObj.TempUnitList.counter
                u = game.EditObj.TempUnitList.unr(i)
                If u > -1 Then
                    If game.Data.UnitObj(u).X <> game.EditObj.TargetX Or game.Data.UnitObj(u).Y <> game.EditObj.TargetY Then
                        f = HexFacing(game.EditObj.TargetX, game.EditObj.TargetY, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0)
                        If f >= 1 And f <= 6 Then
                            If sides.data(f - 1) <> 1 Then cnt += 1
                            sides.data(f - 1) = 1
                        End If
                    End If
                End If
            Next
        End If
        Return CInt(game.Data.RuleVar(31) * Math.Max(2, cnt))
    End Function

    ''' <summary>
    ''' maxAttackStack for a planned attack: a unit counts from its planned hex (TempX, TempY) when
    ''' it has one, and with useListDirection from the side (0-5) in its data2 of
    ''' EditObj.TempUnitList.
    ''' </summary>
    Public Function maxAttackStackPrognosis(ByVal useListDirection As Boolean) As Integer
        Dim sides As New Neighbours
        Dim i, u, f, cnt, ux, uy As Integer

        cnt = 0
        If Not IsNothing(game.EditObj.TempUnitList) Then
            For i = 0 To game.EditObj.TempUnitList.counter
                u = game.EditObj.TempUnitList.unr(i)
                If u > -1 Then
                    f = -1
                    If useListDirection And game.EditObj.TempUnitList.data2(i) >= 0 And game.EditObj.TempUnitList.data2(i) <= 5 Then
                        f = game.EditObj.TempUnitList.data2(i) + 1
                    Else
                        ux = game.Data.UnitObj(u).X
                        uy = game.Data.UnitObj(u).Y
                        If game.Data.UnitObj(u).TempX > -1 Then
                            ux = game.Data.UnitObj(u).TempX
                            uy = game.Data.UnitObj(u).TempY
                        End If
                        If ux > -1 Then f = HexFacing(game.EditObj.TargetX, game.EditObj.TargetY, 0, ux, uy, 0)
                    End If
                    If f >= 1 And f <= 6 Then
                        If sides.data(f - 1) <> 1 Then cnt += 1
                        sides.data(f - 1) = 1
                    End If
                End If
            Next
        End If
        Return CInt(game.Data.RuleVar(31) * Math.Max(2, cnt))
    End Function

    ''' <summary>
    ''' The estimates of the combat window for an attack of the regime in turn with the units of
    ''' EditObj.TempUnitList on hex (x, y) of map 0, kind by EditObj.OrderType (2 land, 11 ranged,
    ''' 14 and 33 air). Entries with Data3 1 (attacker) or 0 (defender) are shown: Id "title#text",
    ''' Data1 the icon (1 concentric, 2 division, 3 stacking, 4 river, 5 supply, 6 HQ, 7 terrain,
    ''' 8 entrenchment, 9 defender stacking, 10 defender supply; 25 to 28 counts: defenders
    ''' retreating, defenders killed, attackers retreating, attackers killed), Data2 the modifier in
    ''' percent or the count, Data4 1 when known (defender figures need the defenders seen well).
    ''' The counts are expected results of the first three rounds. Entries with Data3 -1 carry
    ''' killedAtt, killedDef, retreatAtt and retreatDef in Weight; entries with Data1 -1 the
    ''' ammunition percentage (Weight) of unit Data2.
    ''' </summary>
    Public Function CombatPreviewStats(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        Dim outp As New SimpleStringList
        Dim list As UnitList
        Dim mode, i, j, k, u, sf, tp, reg, dist, known, facing, rt, lt, stack, limit, oldTX, oldTY, dreg As Integer
        Dim attQty, defQty, w, ap, dp, p, shots, rounds As Single
        Dim conc, divF, stackF, riverF, supF, hqF, terrF, entrF, dStackF, dSupF, attMod, defMod As Single
        Dim killsD, retrD, killsA, retrA As Single
        Dim attSF As New SimpleList
        Dim defSF As New SimpleList

        list = game.EditObj.TempUnitList
        If IsNothing(list) Then list = New UnitList
        reg = game.Data.Turn
        If x < 0 Or y < 0 Or reg < 0 Then Return outp
        mode = 0
        If game.EditObj.OrderType = 11 Then mode = 1
        If game.EditObj.OrderType = 14 Or game.EditObj.OrderType = 33 Then mode = 2
        lt = game.Data.MapObj(0).HexObj(x, y).LandscapeType
        rounds = 3

        ' the fighting troops of both sides
        attQty = 0 : riverF = 0 : supF = 0 : hqF = 0 : stack = 0
        For i = 0 To list.counter
            u = list.unr(i)
            If u > -1 Then
                dist = Distance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, x, y, 0)
                If mode = 0 Then stack += GetUnitStackPts(u)
                If mode = 1 Then stack += GetUnitartStackPts(u)
                If mode = 2 Then stack += GetUnitairStackPts(u)
                If mode = 1 And GetArtPercent(u, True) > 0 And game.Data.UnitObj(u).TempLisItemPercentage > 0 And game.Data.UnitObj(u).TempLisItemPercentage < 100 Then
                    outp.Add("ammo", game.Data.UnitObj(u).TempLisItemPercentage, -1, u, -2, 0, 0, False)
                End If
                For j = 0 To game.Data.UnitObj(u).SFCount
                    sf = game.Data.UnitObj(u).SFList(j)
                    tp = game.Data.SFObj(sf).Type
                    If game.Data.SFObj(sf).Qty > 0 And ((mode = 0 And game.Data.SFTypeObj(tp).Theater < 2) Or (mode = 1 And game.Data.SFTypeObj(tp).ArtRange >= Math.Max(1, dist)) Or (mode = 2 And game.Data.SFTypeObj(tp).Theater = 2)) Then
                        attSF.Add(sf, game.Data.SFObj(sf).Qty, u, 0, 0, 0, 0, False)
                        w = game.Data.SFObj(sf).Qty
                        attQty += w
                        ' river crossing of a land attack from a neighbour hex
                        k = 1
                        If mode = 0 Then
                            facing = HexFacing(x, y, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0) - 1
                            If facing >= 0 And facing <= 5 Then
                                rt = game.Data.MapObj(0).HexObj(x, y).RiverType(facing)
                                If rt > -1 Then
                                    p = game.Data.RiverTypeObj(rt).AttackPenalty(game.Data.SFTypeObj(tp).UnitGroup)
                                    If game.Data.MapObj(0).HexObj(x, y).Bridge(facing) Then p = p * game.Data.RuleVar(5)
                                    riverF += w * Math.Max(0, 1 - p)
                                    k = 0
                                End If
                            End If
                        End If
                        If k = 1 Then riverF += w
                        If game.Data.UnitObj(u).LastSupplyPercent >= 0 And game.Data.UnitObj(u).LastSupplyPercent < 100 Then
                            supF += w * (0.5F + game.Data.UnitObj(u).LastSupplyPercent / 200.0F)
                        Else
                            supF += w
                        End If
                        If game.Data.UnitObj(u).HQ > -1 Then
                            hqF += w * (1 + GetRealHqCombatImprovementPercentage(game.Data.UnitObj(u).HQ) / 100.0F * Gethqpow(u, False) / 100.0F)
                        Else
                            hqF += w
                        End If
                    End If
                Next
            End If
        Next
        defQty = 0 : terrF = 0 : dSupF = 0 : known = 1
        For i = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(0).HexObj(x, y).UnitList(i)
            dreg = game.Data.UnitObj(u).Regime
            If dreg <> reg And IsHostileNotSelf(reg, dreg) Then
                If CanWeSeeUnit(u, reg, x, y) < 2 Then known = 0
                For j = 0 To game.Data.UnitObj(u).SFCount
                    sf = game.Data.UnitObj(u).SFList(j)
                    tp = game.Data.SFObj(sf).Type
                    If game.Data.SFObj(sf).Qty > 0 And (mode = 2 Or game.Data.SFTypeObj(tp).Theater < 2) Then
                        defSF.Add(sf, game.Data.SFObj(sf).Qty, u, 0, 0, 0, 0, False)
                        w = game.Data.SFObj(sf).Qty
                        defQty += w
                        p = 1
                        If lt <= game.Data.SFTypeObj(tp).CombatModDef.GetUpperBound(0) Then
                            If game.Data.SFTypeObj(tp).CombatModDef(lt) > 0 Then p = game.Data.SFTypeObj(tp).CombatModDef(lt)
                        End If
                        terrF += w * p
                        If game.Data.UnitObj(u).LastSupplyPercent >= 0 And game.Data.UnitObj(u).LastSupplyPercent < 100 Then
                            dSupF += w * (0.5F + game.Data.UnitObj(u).LastSupplyPercent / 200.0F)
                        Else
                            dSupF += w
                        End If
                    End If
                Next
            End If
        Next
        If attQty > 0 Then
            riverF = riverF / attQty : supF = supF / attQty : hqF = hqF / attQty
        Else
            riverF = 1 : supF = 1 : hqF = 1
        End If
        If defQty > 0 Then
            terrF = terrF / defQty : dSupF = dSupF / defQty
        Else
            terrF = 1 : dSupF = 1
        End If

        ' concentric and divisional bonus of a land attack, stacking as CombatClass counts it
        conc = 1 : divF = 1
        oldTX = game.EditObj.TargetX : oldTY = game.EditObj.TargetY
        game.EditObj.TargetX = x : game.EditObj.TargetY = y
        If mode = 0 Then
            conc = GetConcentricBonus2()
            If conc <= 0 Then conc = 1
            divF = 1 + GetDivBonusForAttack(x, y, 0) / 100.0F
            limit = maxAttackStack()
            If game.Data.RuleVar(859) < 1 Then stack += game.Data.MapObj(0).HexObj(x, y).BattleStack(reg)
        ElseIf mode = 1 Then
            limit = CInt(game.Data.RuleVar(834))
            If game.Data.RuleVar(859) < 1 Then stack += game.Data.MapObj(0).HexObj(x, y).BattleStackArt(reg)
        Else
            limit = CInt(game.Data.RuleVar(833))
            If game.Data.RuleVar(859) < 1 Then stack += game.Data.MapObj(0).HexObj(x, y).BattleStackAir(reg)
        End If
        game.EditObj.TargetX = oldTX : game.EditObj.TargetY = oldTY
        stackF = 1
        If limit > 0 And stack > limit Then stackF = CSng(0.33 + 0.66 * limit / stack)
        dStackF = 1
        k = GetHexStackPts(x, y, 0)
        If game.Data.RuleVar(30) > 0 And k > game.Data.RuleVar(30) Then dStackF = CSng(0.33 + 0.66 * game.Data.RuleVar(30) / k)
        entrF = 1 + HexAverageEntrenchment(x, y) / 100.0F

        attMod = conc * divF * stackF * riverF * supF * hqF
        defMod = terrF * entrF * dSupF

        ' expected hits: a hit when the attack roll (0 to attack) beats the hitpoint roll (0 to
        ' hitpoints); shots spread over the other side by quantity
        killsD = 0 : retrD = 0 : killsA = 0 : retrA = 0
        If attQty > 0 And defQty > 0 Then
            For i = 0 To attSF.Counter
                tp = game.Data.SFObj(attSF.Id(i)).Type
                For j = 0 To defSF.Counter
                    k = game.Data.SFObj(defSF.Id(j)).Type
                    shots = attSF.Weight(i) * Math.Max(1, game.Data.SFTypeObj(tp).Attacks) * defSF.Weight(j) / defQty
                    If mode = 1 Then
                        ap = game.Data.SFTypeObj(tp).AttackArt(game.Data.SFTypeObj(k).UnitGroup)
                    Else
                        ap = game.Data.SFTypeObj(tp).AttackPower(game.Data.SFTypeObj(k).UnitGroup)
                    End If
                    ap = ap * attMod
                    dp = game.Data.SFTypeObj(k).HitPointsDef(game.Data.SFTypeObj(tp).UnitGroup)
                    If dp <= 0 Then dp = game.Data.SFTypeObj(k).HitPoints(game.Data.SFTypeObj(tp).UnitGroup)
                    dp = dp * defMod
                    If ap <= 0 Then
                        p = 0
                    ElseIf ap + 1 >= dp + 1 Then
                        p = 1 - (dp + 1) / (2 * (ap + 1))
                    Else
                        p = (ap + 1) / (2 * (dp + 1))
                    End If
                    killsD += shots * p * game.Data.SFTypeObj(tp).KillPercent / 100
                    retrD += shots * p * game.Data.SFTypeObj(tp).RetreatPercent / 100
                    ' return fire only in a land battle
                    If mode = 0 Then
                        shots = defSF.Weight(j) * Math.Max(1, game.Data.SFTypeObj(k).Attacks) * attSF.Weight(i) / attQty
                        ap = game.Data.SFTypeObj(k).AttackPowerDef(game.Data.SFTypeObj(tp).UnitGroup)
                        If ap <= 0 Then ap = game.Data.SFTypeObj(k).AttackPower(game.Data.SFTypeObj(tp).UnitGroup)
                        ap = ap * dStackF * dSupF
                        dp = game.Data.SFTypeObj(tp).HitPoints(game.Data.SFTypeObj(k).UnitGroup)
                        If ap <= 0 Then
                            p = 0
                        ElseIf ap + 1 >= dp + 1 Then
                            p = 1 - (dp + 1) / (2 * (ap + 1))
                        Else
                            p = (ap + 1) / (2 * (dp + 1))
                        End If
                        killsA += shots * p * game.Data.SFTypeObj(k).KillPercent / 100
                        retrA += shots * p * game.Data.SFTypeObj(k).RetreatPercent / 100
                    End If
                Next
            Next
        End If
        killsD = Math.Min(defQty, killsD * rounds) : retrD = Math.Min(defQty, retrD * rounds)
        killsA = Math.Min(attQty, killsA * rounds) : retrA = Math.Min(attQty, retrA * rounds)

        If mode = 0 Then
            outp.Add("Concentric attack#Attacking from more sides of the hex raises the attack.", 0, 1, CInt((conc - 1) * 100), 1, 1, 0, False)
            outp.Add("Divisional bonus#Units of one division attacking together fight better.", 0, 2, CInt((divF - 1) * 100), 1, 1, 0, False)
            outp.Add("River crossing#Attacking across a river lowers the attack; a bridge takes off part of it.", 0, 4, CInt((riverF - 1) * 100), 1, 1, 0, False)
        End If
        outp.Add("Attack stacking#Stack points above the limit of " & limit.ToString & " count only partly (" & stack.ToString & " in the attack).", 0, 3, CInt((stackF - 1) * 100), 1, 1, 0, False)
        outp.Add("Supply#Attackers short of supply fight weaker.", 0, 5, CInt((supF - 1) * 100), 1, 1, 0, False)
        outp.Add("HQ support#The combat bonus of the attackers' HQs.", 0, 6, CInt((hqF - 1) * 100), 1, 1, 0, False)
        outp.Add("Defenders retreating#Estimated defending troops forced back in the first 3 rounds.", 0, 25, CInt(retrD), 1, known, 0, False)
        outp.Add("Defenders killed#Estimated defending troops destroyed in the first 3 rounds.", 0, 26, CInt(killsD), 1, known, 0, False)
        outp.Add("Terrain#What the landscape adds to the defenders' hitpoints.", 0, 7, CInt((terrF - 1) * 100), 0, known, 0, False)
        outp.Add("Entrenchment#The average entrenchment of the hex adds to the defenders' hitpoints.", 0, 8, CInt((entrF - 1) * 100), 0, 1, 0, False)
        outp.Add("Defender stacking#Defenders above the hex stack limit fight back only partly.", 0, 9, CInt((dStackF - 1) * 100), 0, known, 0, False)
        outp.Add("Defender supply#Defenders short of supply take hits more easily.", 0, 10, CInt((dSupF - 1) * 100), 0, known, 0, False)
        If mode = 0 Then
            outp.Add("Attackers retreating#Estimated attacking troops forced back in the first 3 rounds.", 0, 27, CInt(retrA), 0, known, 0, False)
            outp.Add("Attackers killed#Estimated attacking troops destroyed in the first 3 rounds.", 0, 28, CInt(killsA), 0, known, 0, False)
        End If
        If known = 1 Then
            outp.Add("killedAtt", CInt(killsA), 0, 0, -1, 0, 0, False)
            outp.Add("killedDef", CInt(killsD), 0, 0, -1, 0, 0, False)
            outp.Add("retreatAtt", CInt(retrA), 0, 0, -1, 0, 0, False)
            outp.Add("retreatDef", CInt(retrD), 0, 0, -1, 0, 0, False)
        End If
        Return outp
    End Function

    ''' <summary>
    ''' Interdiction of a move of unit unr from (x1, y1) to (x2, y2): each troop of type sftype (-1
    ''' any) is lost with chance percent. The losses are credited to the interdicting units
    ''' (SetAntiSupplyKills over the route of the last move prediction). Returns how many were
    ''' lost.
    ''' </summary>
    Public Function DoDestroyRandom(ByVal unr As Integer, ByVal sftype As Integer, ByVal percent As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim i, q, sfnr, tp, lost, total As Integer

        total = 0
        If unr < 0 Or unr > game.Data.UnitCounter Or percent <= 0 Then Return 0
        For i = game.Data.UnitObj(unr).SFCount To 0 Step -1
            sfnr = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sfnr).Type
            If sftype = -1 Or tp = sftype Then
                lost = 0
                For q = 1 To game.Data.SFObj(sfnr).Qty
                    If Rnd() * 100 < percent Then lost += 1
                Next
                If lost > 0 Then
                    total += lost
                    SetAntiSupplyKills(x1, y1, map1, x2, y2, map2, 0, tp, lost)
                    game.Data.SFObj(sfnr).Qty -= lost
                    If game.Data.SFObj(sfnr).Qty <= 0 Then game.Data.RemoveSF(sfnr)
                End If
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Interdiction of transport capacity: unit unr loses transporters of the theater (0 land and
    ''' 1 naval troops with Cap, 2 troops with RailCap) worth capacityAmount, one at a time from
    ''' randomly chosen ones; the last one only with the chance of the capacity left over its own.
    ''' The losses are credited as in DoDestroyRandom. Returns how many were lost.
    ''' </summary>
    Public Function DoDestroyTransporters(ByVal unr As Integer, ByVal theater As Integer, ByVal capacityAmount As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim i, sfnr, tp, cap, pick, total, lost As Integer
        Dim cand As SimpleList

        lost = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        Do While capacityAmount > 0
            cand = New SimpleList
            total = 0
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                tp = game.Data.SFObj(sfnr).Type
                cap = 0
                If theater = 2 Then
                    cap = game.Data.SFTypeObj(tp).RailCap
                ElseIf game.Data.SFTypeObj(tp).Theater = theater Then
                    cap = game.Data.SFTypeObj(tp).Cap
                End If
                If cap > 0 And game.Data.SFObj(sfnr).Qty > 0 Then
                    cand.Add(sfnr, game.Data.SFObj(sfnr).Qty, cap, 0, 0, 0, 0, False)
                    total += game.Data.SFObj(sfnr).Qty
                End If
            Next
            If cand.Counter = -1 Then Exit Do
            pick = CInt(Int(Rnd() * total))
            For i = 0 To cand.Counter
                If pick < cand.Weight(i) Then Exit For
                pick -= cand.Weight(i)
            Next
            If i > cand.Counter Then i = cand.Counter
            sfnr = cand.Id(i)
            cap = cand.Data1(i)
            If capacityAmount < cap Then
                If Rnd() * cap >= capacityAmount Then Exit Do
            End If
            capacityAmount -= cap
            lost += 1
            tp = game.Data.SFObj(sfnr).Type
            SetAntiSupplyKills(x1, y1, map1, x2, y2, map2, 0, tp, 1)
            game.Data.SFObj(sfnr).Qty -= 1
            If game.Data.SFObj(sfnr).Qty <= 0 Then game.Data.RemoveSF(sfnr)
        Loop
        Return lost
    End Function

    ''' <summary>
    ''' Engineers and land power in hex (x, y) of map 0, of regime reg (-1 any): x the power points
    ''' of land troops with engineer points (SFType EP), y the power points of all land troops,
    ''' data1 the highest EntrenchPower among those engineers.
    ''' </summary>
    Public Function EPandPowerInHex(ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer) As Coordinate
        Dim c As New Coordinate
        Dim i, j, u, sf, tp, pow As Integer

        c.x = 0
        c.y = 0
        c.data1 = 0
        If x < 0 Or y < 0 Then Return c
        For i = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(0).HexObj(x, y).UnitList(i)
            If reg = -1 Or game.Data.UnitObj(u).Regime = reg Then
                For j = 0 To game.Data.UnitObj(u).SFCount
                    sf = game.Data.UnitObj(u).SFList(j)
                    tp = game.Data.SFObj(sf).Type
                    If game.Data.SFTypeObj(tp).Theater = 0 Then
                        pow = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
                        c.y += pow
                        If game.Data.SFTypeObj(tp).EP > 0 Then
                            c.x += pow
                            If CInt(Int(game.Data.SFTypeObj(tp).EntrenchPower)) > c.data1 Then c.data1 = CInt(Int(game.Data.SFTypeObj(tp).EntrenchPower))
                        End If
                    End If
                Next
            End If
        Next
        Return c
    End Function

    ''' <summary>
    ''' The average entrenchment (CurrentEntrench) of the land troops in hex (x, y) of map 0,
    ''' weighted by quantity; 0 without any.
    ''' </summary>
    Public Function HexAverageEntrenchment(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i, j, u, sf, qty As Integer
        Dim tot As Single

        If x < 0 Or y < 0 Then Return 0
        qty = 0
        tot = 0
        For i = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(0).HexObj(x, y).UnitList(i)
            For j = 0 To game.Data.UnitObj(u).SFCount
                sf = game.Data.UnitObj(u).SFList(j)
                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 0 Then
                    qty += game.Data.SFObj(sf).Qty
                    tot += game.Data.SFObj(sf).Qty * game.Data.SFObj(sf).CurrentEntrench
                End If
            Next
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

End Class
