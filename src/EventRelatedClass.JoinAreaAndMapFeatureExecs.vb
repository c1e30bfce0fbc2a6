' Runs scripted event actions by writing straight into game.Data, mostly on the map chosen by
' game.EditObj.EventMap. Every executor takes the same five parameters, three or four integers and
' a string, and ignores the ones its action does not need. ExecJoinArea is the largest. It hands
' matching hexes to a regime, and it destroys, relocates or converts the units there that are not
' allied with that regime. It then clears location production the new owner cannot support.
' ExecChangeLocType creates, retypes or removes a hex's location, expands tags and random names in
' its string, and re-clamps the entrenchment of the units on that hex. The hex-edge executors
' (landscape, river, bridge) keep both sides of a shared edge in step by using HexNeighbour and
' HexFacing.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Sets the Blocked flag of event eventnr; the other four parameters are ignored.
    ''' </summary>
    Sub ExecBlockEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.EventObj(eventnr).Blocked = True
    End Sub

    ''' <summary>
    ''' Replaces the display name of regime regnr with datastring as given; the integer parameters
    ''' after the first are ignored.
    ''' </summary>
    Sub ExecChangeRegimeName(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).Name = datastring
    End Sub

    ''' <summary>
    ''' Gives hexes to regime toregnr. A hex matches when slot areaslot of its AreaCode equals
    ''' areacode, or every hex matches when areaslot is -1. On a land hex, units not allied with
    ''' toregnr are handled by unitstoareacode: -1 destroys them, a value above -1 moves them to
    ''' allied hexes in that area (or destroys them if there are none), and a value below -1
    ''' switches them to toregnr. A final pass drops production items that any location owned by
    ''' toregnr can no longer build.
    ''' </summary>
    Sub ExecJoinArea(areaslot As Integer, areacode As Integer, ByVal toregnr As Integer, unitstoareacode As Integer, datastring As String)
        Dim x As Integer
        Dim i As Integer
        Dim repl As Boolean
        Dim lastsf As Integer
        Dim alllist As SimpleList
        Dim alllistcount As Integer
        Dim mx As Integer
        Dim my As Integer
        Dim lastdist As Integer
        Dim uid As Integer
        Dim uid2 As Integer
        Dim aid As Integer
        Dim elc As Integer
        Dim hasall As Boolean

        ' The bounds are inclusive, so MapWidth and MapHeight are the last valid indices rather
        ' than sizes.
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Hexes that toregnr already owns are skipped completely, so their units, recon
                ' and location production stay as they are.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime <> toregnr Then
                    repl = False
                    ' An areaslot of -1 turns the area filter off and matches the whole event map.
                    If areaslot > -1 Then
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                            repl = True
                        End If
                    Else
                        repl = True
                    End If
                    If repl = True Then
                        ' Sea hexes skip all unit handling but still fall through to the
                        ' ownership, recon and location reset after this block.
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = False Then
                            If unitstoareacode = -1 Then
                                i = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                                ' Counts down from UnitCounter, so removing the current unit
                                ' cannot shift entries that are still to be visited.
                                Do Until i < 0
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)).Regime, toregnr, False) = True Then
                                        'do nothing
                                    Else
                                        ' Before a unit is removed, the Qty of each of its
                                        ' subformations is added to its own regime's SLoss for
                                        ' that subformation type in the current round. Destroyed
                                        ' troops therefore show up as losses.
                                        For mm = 0 To game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)).SFCount
                                            lastsf = game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)).SFList(mm)
                                            game.Data.RegimeObj(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)).Regime).SLoss(game.Data.SFObj(lastsf).Type, game.Data.Round) += game.Data.SFObj(lastsf).Qty
                                        Next
                                        ' Clears the editor selection so that it does not point at
                                        ' a unit that no longer exists.
                                        If game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i) Then
                                            game.EditObj.UnitSelected = -1
                                        End If
                                        game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i), game, False)
                                        game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1, -1, False, "", "", -1)
                                    End If
                                    i -= 1
                                Loop
                            ElseIf unitstoareacode > -1 Then   'move units to the area
                                ' Collects candidate hexes anywhere on the event map whose
                                ' AreaCode in the same slot areaslot equals unitstoareacode. Each
                                ' must be owned by a regime allied with, or equal to, the current
                                ' owner of hex (x,y); ownership only changes further down, so this
                                ' is still the old owner.
                                alllist = New SimpleList
                                alllistcount = 0
                                For mx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                                    For my = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                                        'is in area to move?
                                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(mx, my).AreaCode(areaslot) = unitstoareacode Then
                                            'is occupied by allied?
                                            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.EventMap).HexObj(mx, my).Regime, game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, False) = True Then
                                                ' The weight is the hex distance, capped through the
                                                ' 9999 argument, plus 10 for each unit already
                                                ' there, and the unit count is read from map 0.
                                                ' Example: distance 4 with UnitCounter 1 (two units)
                                                ' gives 4 + 10*2 = 24.
                                                lastdist = game.HandyFunctionsObj.Distance(x, y, game.EditObj.EventMap, mx, my, game.EditObj.EventMap, 9999)
                                                If game.Data.MapObj(0).HexObj(mx, my).UnitCounter > -1 Then
                                                    lastdist += 10 * (game.Data.MapObj(0).HexObj(mx, my).UnitCounter + 1)
                                                End If
                                                alllistcount += 1
                                                ' Data1 and Data2 hold the candidate's coordinates;
                                                ' alllistcount only serves as a running id for the
                                                ' entry.
                                                alllist.Add(alllistcount, lastdist, mx, my, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    Next
                                Next
                                alllist.Sort()
                                ' A Counter of -1 means no candidate hex exists, and the Else
                                ' branch below then destroys the units just as unitstoareacode -1
                                ' does.
                                If alllist.Counter > -1 Then
                                    lastdist = 0
                                    For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                        ' By default each unit goes to entry 0, the entry the sort
                                        ' places first. lastdist is reused here as the index of
                                        ' the chosen entry, not as a distance.
                                        mx = alllist.Data1(0)
                                        my = alllist.Data2(0)
                                        lastdist = 0
                                        uid = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(uid).Regime, toregnr, False) = True Then
                                            'do nothing
                                        Else
                                            ' A unit with a Historical value prefers a candidate
                                            ' hex that already holds a unit with the same
                                            ' Historical value, and candidates are scanned in
                                            ' sorted order. Setting j past Counter and then Exit
                                            ' For ends both loops at the first match.
                                            If game.Data.UnitObj(uid).Historical > -1 Then
                                                For j = 0 To alllist.Counter
                                                    For mm = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(alllist.Data1(j), alllist.Data2(j)).UnitCounter
                                                        uid2 = game.Data.MapObj(game.EditObj.EventMap).HexObj(alllist.Data1(j), alllist.Data2(j)).UnitList(mm)
                                                        If game.Data.UnitObj(uid2).Historical = game.Data.UnitObj(uid).Historical Then
                                                            mx = alllist.Data1(j)
                                                            my = alllist.Data2(j)
                                                            lastdist = j
                                                            j = alllist.Counter + 1
                                                            Exit For
                                                        End If
                                                    Next
                                                Next
                                            End If
                                            ' Runs the recon and zone-of-control update for the
                                            ' move while the unit still carries its old X, Y and
                                            ' Map, so it has to come before those fields are
                                            ' overwritten.
                                            game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(uid).X, game.Data.UnitObj(uid).Y, game.Data.UnitObj(uid).Map, mx, my, game.EditObj.EventMap, game.Data.UnitObj(uid).Regime, uid, False, False, True, 0)
                                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(uid)
                                            game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1, -1, False, "", "", -1)
                                            game.Data.MapObj(game.EditObj.EventMap).HexObj(mx, my).AddUnitToList(uid)
                                            game.HandyFunctionsObj.HistoryAddHex(mx, my, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit added", -1, -1, False, "", "", -1)
                                            game.Data.UnitObj(uid).X = mx
                                            game.Data.UnitObj(uid).Y = my
                                            ' Clears the AI plan and goal, which referred to the
                                            ' unit's old position.
                                            game.Data.UnitObj(uid).AIPlanRef = Nothing
                                            game.Data.UnitObj(uid).AIUnitGoal = 0
                                            ' Makes the chosen hex 10 points costlier and
                                            ' re-sorts, so that later units spread out. Example:
                                            ' with weights 3 and 8, the first unit takes the 3
                                            ' (now 13), the second the 8 (now 18), and the third
                                            ' the 13.
                                            alllist.Weight(lastdist) += 10
                                            alllist.Sort()
                                        End If
                                    Next
                                Else
                                    For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)).Regime, toregnr, False) = True Then
                                            'do nothing
                                        Else
                                            For mm = 0 To game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)).SFCount
                                                lastsf = game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)).SFList(mm)
                                                game.Data.RegimeObj(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)).Regime).SLoss(game.Data.SFObj(lastsf).Type, game.Data.Round) += game.Data.SFObj(lastsf).Qty
                                            Next
                                            If game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i) Then
                                                game.EditObj.UnitSelected = -1
                                            End If
                                            game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i), game, False)
                                            game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1, -1, False, "", "", -1)
                                        End If
                                    Next
                                End If
                            Else
                                ' A unitstoareacode below -1 keeps every unit in place and
                                ' switches the regime of each non-allied unit to toregnr.
                                For mm = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                    aid = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(mm)
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(aid).Regime, toregnr, False) = True Then
                                        'do nothing
                                    Else
                                        game.Data.UnitObj(aid).Regime = toregnr
                                    End If
                                Next
                            End If
                        End If
                        ' Ownership changes for every matched hex, sea or land, after its units
                        ' have been handled.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = toregnr
                        ' Gives the new owner full recon of the hex at once.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(toregnr) = 999
                        ' Also raises MaxRecon, but only while it is toregnr's turn and toregnr is
                        ' not the local regime.
                        If (game.Data.Turn = toregnr) And toregnr <> game.HandyFunctionsObj.GetLocalRegime Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).MaxRecon = 999
                        End If
                        ' A location on a captured hex loses all four production slots and its HQ
                        ' link, so the new owner starts with an empty production queue.
                        elc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        If elc > -1 Then
                            For ewz6 = 0 To 3
                                game.Data.LocObj(elc).ProdPercent(ewz6) = 0
                                game.Data.LocObj(elc).ProdPointRemainder(ewz6) = 0.0
                                game.Data.LocObj(elc).ProdPercent(ewz6) = 0
                                game.Data.LocObj(elc).Production(ewz6) = -1
                            Next
                            game.Data.LocObj(elc).HQ = -1
                        End If
                    End If
                End If
            Next
        Next
        ' Checks every location standing on a hex owned by toregnr, reading the owner from map 0
        ' at the location's X and Y; this includes locations the regime held before the join. Each
        ' production slot that CanProduceItem rejects for toregnr is cleared.
        For i = 0 To game.Data.LocCounter
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(i).X, game.Data.LocObj(i).Y).Regime = toregnr Then
                For j = 0 To 3
                    If game.Data.LocObj(i).Production(j) > -1 Then
                        hasall = game.HandyFunctionsObj.CanProduceItem(i, toregnr, game.Data.LocObj(i).Production(j), -1, False, True).result
                        If hasall = False Then
                            game.Data.LocObj(i).ProdPercent(j) = 0
                            game.Data.LocObj(i).ProdPointRemainder(j) = 0.0
                            game.Data.LocObj(i).ProdPercent(j) = 0
                            game.Data.LocObj(i).Production(j) = -1
                        End If
                    End If
                Next
            End If
        Next

    End Sub


    ''' <summary>
    ''' Removes from regime regnr's units (PreDef = -1 only) the subformations of people pplnr, or
    ''' all of them when pplnr is -1, and counts their Qty as losses. A unit is removed only if it
    ''' had subformations and now has none; units that were already empty are kept. The trailing
    ''' parameters are ignored.
    ''' </summary>
    Sub ExecDisbandUnits(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim lastsf As Integer
        Dim unitsfcounter As Integer

        ' Counts down so that removing unit i does not skip the units still to be checked.
        For i = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(i).Regime = regnr And game.Data.UnitObj(i).PreDef = -1 Then
                ' Records the count before removal, which is how a unit emptied here is told apart
                ' from one that started with no subformations.
                unitsfcounter = game.Data.UnitObj(i).SFCount
                If unitsfcounter > -1 Then
                    ' Runs backwards over SFList because RemoveSF is called on entries of this
                    ' same list.
                    For mm = game.Data.UnitObj(i).SFCount To 0 Step -1
                        lastsf = game.Data.UnitObj(i).SFList(mm)
                        If game.Data.SFObj(lastsf).People = pplnr Or pplnr = -1 Then
                            game.Data.RegimeObj(regnr).SLoss(game.Data.SFObj(lastsf).Type, game.Data.Round) += game.Data.SFObj(lastsf).Qty
                            game.Data.RemoveSF(lastsf)
                        End If
                    Next
                End If
                If unitsfcounter > -1 And game.Data.UnitObj(i).SFCount = -1 Then    'disband units with no more sf
                    If game.EditObj.UnitSelected = i Then
                        game.EditObj.UnitSelected = -1
                    End If
                    game.Data.RemoveUnit(i, game, False)
                End If
            End If
        Next

    End Sub

    Sub ExecChangeDipBlock(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Toggles rather than sets, so a second firing restores the previous DipBlock state.
        game.Data.RegimeObj(regnr).DipBlock = Not game.Data.RegimeObj(regnr).DipBlock
    End Sub


    ''' <summary>
    ''' Damages or repairs the primary location and the Location3 location of hex (x,y). A positive
    ''' dammpts goes through DoStrucPtsDammage; zero or a negative value adds its absolute size as
    ''' repair. In both cases the result is then capped at the location type's StructuralPts.
    ''' Example: maximum 100, current 90, dammpts -25 gives 115, which is capped to 100.
    ''' </summary>
    Sub ExecDoStructuralDammage(ByVal x As Integer, ByVal y As Integer, ByVal dammpts As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim lastloc As Integer
        ' Only upper bounds are checked, and against the size of map 0, even though the event map
        ' is indexed below.
        If x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return
        lastloc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
        If lastloc > -1 Then
            If dammpts > 0 Then
                game.HandyFunctionsObj.DoStrucPtsDammage(x, y, game.EditObj.EventMap, dammpts, True, False, 0)
            Else
                game.Data.LocObj(lastloc).StructuralPts += Math.Abs(dammpts)
            End If
            ' Reads Location again after the damage call and checks for -1 before clamping,
            ' because that call works on the hex rather than on this location index.
            lastloc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
            If lastloc > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(lastloc).Type).StructuralPts < game.Data.LocObj(lastloc).StructuralPts Then
                    game.Data.LocObj(lastloc).StructuralPts = game.Data.LocTypeObj(game.Data.LocObj(lastloc).Type).StructuralPts
                End If
            End If
        End If

        lastloc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location3
        If lastloc > -1 Then
            If dammpts > 0 Then
                ' For Location3 the same hex-level routine is called again with the same points.
                game.HandyFunctionsObj.DoStrucPtsDammage(x, y, game.EditObj.EventMap, dammpts, True, False, 0)
            Else
                game.Data.LocObj(lastloc).StructuralPts += Math.Abs(dammpts)
            End If
            lastloc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location3
            If lastloc > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(lastloc).Type).StructuralPts < game.Data.LocObj(lastloc).StructuralPts Then
                    game.Data.LocObj(lastloc).StructuralPts = game.Data.LocTypeObj(game.Data.LocObj(lastloc).Type).StructuralPts
                End If
            End If
        End If
    End Sub


    Sub ExecSetLT(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' v must be a valid landscape index from 0 to LandscapeTypeCounter; any other value
        ' changes nothing.
        If v > -1 And v <= game.Data.LandscapeTypeCounter Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = v
            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = True Then
                ' Turning a hex into sea strips roads, rivers and bridges on all six sides, and on
                ' the matching side of each neighbour too. HexNeighbour takes a 1-based direction
                ' and the side arrays are 0-based, hence j + 1.
                For j = 0 To 5
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(j) = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(j) = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(j) = False
                    Dim cd As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, j + 1)               'neighbour
                    Dim newFacing As Integer
                    If cd.onmap = True Then
                        ' The opposite side is (j + 3) mod 6. Example: side 4 of this hex is side
                        ' 1 of that neighbour.
                        newFacing = j + 3
                        If newFacing > 5 Then newFacing -= 6
                        game.Data.MapObj(cd.map).HexObj(cd.x, cd.y).RoadType(newFacing) = -1
                        game.Data.MapObj(cd.map).HexObj(cd.x, cd.y).RiverType(newFacing) = -1
                        game.Data.MapObj(cd.map).HexObj(cd.x, cd.y).Bridge(newFacing) = False
                    End If
                Next
            End If
        End If
    End Sub

    Sub ExecSetSprite(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' The sprite range depends on the hex's current landscape type, so when both landscape and
        ' sprite change, ExecSetLT must run first.
        If v > -1 And v <= game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).BasicSpriteCounter Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = v
        End If
    End Sub

    Sub ExecSetSlot(ByVal x As Integer, ByVal y As Integer, code As Integer, ByVal v As Integer, ByVal datastring As String)
        ' Writes area code v into slot code of the hex; the same slots are what ExecJoinArea
        ' filters on.
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(code) = v
    End Sub

    Public Sub ExecChangecombatMod(pplnr As Integer, pplgroup As Integer, newpercent As Integer, data4 As Integer, datastring As String)
        ' Stores the percentage as a fraction, so 150 becomes 1.5; integer / in VB yields a
        ' floating-point result.
        game.Data.PeopleObj(pplnr).BattleForMod(pplgroup) = newpercent / 100
    End Sub

    Public Sub ExecMoveModifier(movetype As Integer, percent As Integer, val3 As Integer, data4 As Integer, datastring As String)
        ' Covers movement types 0 to 99, and a movetype of -1 writes percent into all 100 of them.
        For i = 0 To 99
            If i = movetype Or movetype = -1 Then
                game.Data.MoveTypePenalty(i) = percent
            End If
        Next
    End Sub

    Public Sub ExecMoveTypeTransportType(movetype As Integer, newValue As Integer, mode As Integer, data4 As Integer, datastring As String)
        For i = 0 To 99
            ' A mode of 1 or less writes the first transport table and a mode of 2 writes the
            ' second; any other mode changes nothing. A movetype of -1 covers all 100 entries.
            If mode <= 1 Then
                If i = movetype Or movetype = -1 Then
                    game.Data.transportMovementType(i) = newValue
                End If
            ElseIf mode = 2 Then
                If i = movetype Or movetype = -1 Then
                    game.Data.transportMovementType2(i) = newValue
                End If
            End If
        Next
    End Sub

    Public Sub ExecCombatModifier(unittype As Integer, percent As Integer, val3 As Integer, data4 As Integer, datastring As String)
        ' percent is stored as given, not divided by 100 as ExecChangecombatMod does.
        game.Data.UnitTypePenalty(unittype) = percent
    End Sub

    Public Sub ExecWheater(r As Integer, g As Integer, b As Integer, data4 As Integer, datastring As String)
        ' Slots 0, 1 and 2 hold the red, green and blue parts of the weather color.
        game.Data.WheaterColor(0) = r
        game.Data.WheaterColor(1) = g
        game.Data.WheaterColor(2) = b
    End Sub

    Public Sub ExecChangeRiver(x As Integer, y As Integer, ByVal oldriver As Integer, newriver As Integer, datastring As String)
        Dim tempfacing As Integer
        For i = 0 To 5
            ' Only sides whose river equals oldriver change. The neighbour's matching side is
            ' found with HexFacing, which returns a 1-based facing, so 1 is subtracted before
            ' indexing.
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(i) = oldriver Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(i) = newriver
                Dim cd As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, i + 1)                 'for neighbours
                If cd.onmap = True Then
                    tempfacing = game.HandyFunctionsObj.HexFacing(cd.x, cd.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(cd.x, cd.y).RiverType(tempfacing - 1) = newriver
                End If
            End If
        Next
    End Sub

    Public Sub ExecChangeRoad(x As Integer, y As Integer, ByVal oldroad As Integer, newroad As Integer, datastring As String)
        For i = 0 To 5
            ' Changes roads on this hex only; unlike the river and bridge executors, the
            ' neighbour's opposite side is left as it is.
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(i) = oldroad Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(i) = newroad
            End If
        Next
    End Sub

    ''' <summary>
    ''' direction is a 0-based side. Any bridge value other than -1 builds the bridge and -1 removes
    ''' it, on this hex and on the neighbour's facing side, if that neighbour is on the map.
    ''' </summary>
    Public Sub ExecChangeBridge(x As Integer, y As Integer, direction As Integer, bridge As Integer, datastring As String)
        Dim tempfacing As Integer
        Dim cd As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, direction + 1)             'for neighbour
        If cd.onmap = True Then
            tempfacing = game.HandyFunctionsObj.HexFacing(cd.x, cd.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)    'and facing
            tempfacing -= 1
            If bridge = -1 Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(cd.x, cd.y).Bridge(tempfacing) = False
            Else
                game.Data.MapObj(game.EditObj.EventMap).HexObj(cd.x, cd.y).Bridge(tempfacing) = True
            End If
        End If
        If bridge = -1 Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(direction) = False
        Else
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(direction) = True
        End If

    End Sub

    Public Sub ExecChangeAIVP(x As Integer, y As Integer, regnr As Integer, aivp As Integer, datastring As String)
        Dim i As Integer

        ' Writes layer 0 of the AI victory-point map at (x,y), for every regime when regnr is -1.
        If regnr = -1 Then
            For i = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i).AIVP(0).Value(x, y) = aivp
            Next
        Else
            game.Data.RegimeObj(regnr).AIVP(0).Value(x, y) = aivp
        End If

    End Sub

    Public Sub ExecChangeLocType(x As Integer, y As Integer, loctype As Integer, ppl As Integer, datastring As String)
        Dim repl As Integer = 1
        Dim lastkat As String
        Dim tempstring As String
        ' Expands each [tempstring]n[/tempstring] in datastring into game.Data.RealTempString(n),
        ' repeating until no pair is left. Example: "Fort [tempstring]3[/tempstring]" becomes
        ' "Fort " followed by RealTempString(3). The loop stops when the first closing tag does
        ' not come after the opening tag.
        Do While repl = 1
            repl = 0
            Dim pos As Integer = InStr(datastring, "[tempstring]")
            Dim pos2 As Integer
            If pos > 0 Then
                pos2 = InStr(datastring, "[/tempstring]")
                If pos2 > pos And pos2 > 0 Then
                    lastkat = Mid(datastring, pos + Len("[tempstring]"), pos2 - (pos + Len("[tempstring]")))
                    tempstring = game.Data.RealTempString(CInt(Val(lastkat)))
                    lastkat = Left(datastring, pos - 1) & tempstring & Mid(datastring, pos2 + Len("[/tempstring]"))
                    datastring = lastkat
                    repl = 1
                End If
            End If
        Loop

        Dim cloc As Integer
        Dim lastregime As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        ' A loctype of -1 removes any location on the hex, and the entrenchment step further down
        ' is skipped.
        If loctype = -1 Then    'remove loc
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                game.Data.RemoveLoc(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location)
            End If
        Else
            Dim rw As Integer
            Dim newname As String
            Dim sl As Integer
            Dim pl As Integer
            Dim du As Integer
            Dim tid As Integer
            Dim tsf As Integer
            Dim lastlandtype As Integer
            Dim lastsfgroup As Integer
            Dim elnr As Integer
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location = -1 Then
                ' AddLoc appends the new location, so LocCounter is its index from here on.
                game.Data.AddLoc(x, y, 0)
                game.Data.LocObj(game.Data.LocCounter).Type = loctype
                game.Data.LocObj(game.Data.LocCounter).People = ppl
                ' A new supply base starts with its type's full supply and fuel and supplyBaseMode
                ' 1; any other location type starts with none.
                If game.Data.LocTypeObj(loctype).isSupplyBase = True Then
                    game.Data.LocObj(game.Data.LocCounter).supply = game.Data.LocTypeObj(loctype).maxSupply
                    game.Data.LocObj(game.Data.LocCounter).fuel = game.Data.LocTypeObj(loctype).maxFuel
                    game.Data.LocObj(game.Data.LocCounter).supplyBaseMode = 1
                    game.Data.LocObj(game.Data.LocCounter).supplyBaseFixed = 0
                Else
                    game.Data.LocObj(game.Data.LocCounter).supply = 0
                    game.Data.LocObj(game.Data.LocCounter).fuel = 0
                    game.Data.LocObj(game.Data.LocCounter).supplyBaseMode = 0
                    game.Data.LocObj(game.Data.LocCounter).supplyBaseFixed = 0
                End If
                game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location = game.Data.LocCounter
                ' On this path the overdraw only requires OverdrawLTNr, whereas changing an
                ' existing location also requires OverdrawSpriteNr > -1.
                If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
                End If
                If game.Data.LocTypeObj(loctype).PictureLT > -1 And game.Data.LocTypeObj(loctype).PictureSprite > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = game.Data.LocTypeObj(loctype).PictureLT
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = game.Data.LocTypeObj(loctype).PictureSprite
                End If
                ' The location takes the hex's name unless the expanded datastring is longer than
                ' one character.
                game.Data.LocObj(game.Data.LocCounter).Name = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Name
                If Len(datastring) > 1 Then game.Data.LocObj(game.Data.LocCounter).Name = datastring
                ' Types with an AutoProd item start producing it at 100% in slot 0.
                If game.Data.LocTypeObj(loctype).AutoProd > -1 Then
                    game.Data.LocObj(game.Data.LocCounter).ProdPercent(0) = 100
                    game.Data.LocObj(game.Data.LocCounter).Production(0) = game.Data.LocTypeObj(loctype).AutoProd
                End If

                game.ProcessingObj.LocationProductionPrognosis()
                ' "random" anywhere in datastring, in any case, picks a name from a string list.
                ' The list ID is read from character 7 onward, so it assumes the word comes first:
                ' "random12" gives Val("12") = 12. Up to 1000 draws are made for a name no
                ' location has yet. When every draw collides, the last draw is kept; when every
                ' draw returns -1, the name becomes empty.
                If InStr(LCase(datastring), "random") > 0 Then
                    rw = 0
                    newname = ""
                    repl = 0
                    Do Until rw = 1000
                        rw = rw + 1
                        sl = CInt(Val(Mid(datastring, 7, Len(datastring) - 6)))
                        pl = ppl
                        du = game.ProcessingObj.GetRandomFromStringList(game.HandyFunctionsObj.GetStringListByID(sl), 0)
                        If du > -1 Then
                            newname = game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(sl)).Data(du, 1)
                            repl = 0
                            For i = 0 To game.Data.LocCounter
                                ' The new location still carries datastring as its name at this
                                ' point, so it takes part in this uniqueness check too.
                                If game.Data.LocObj(i).Name = newname Then
                                    repl = 1
                                End If
                            Next
                            If repl = 0 Then
                                Exit Do
                            End If
                        End If
                    Loop
                    game.Data.LocObj(game.Data.LocCounter).Name = newname
                End If
                cloc = game.Data.LocCounter
            Else    'change loc type
                cloc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                ' Keeps the share of structural points across the type change. Example: 150 out of
                ' an old maximum of 200 is 0.75, which gives 300 under a new maximum of 400. If
                ' the old type's maximum is 0, the ratio stays 1 and the location gets the full
                ' new maximum.
                Dim structratio As Single = 1
                If game.Data.LocTypeObj(game.Data.LocObj(cloc).Type).StructuralPts > 0 Then
                    structratio = CSng(game.Data.LocObj(cloc).StructuralPts / game.Data.LocTypeObj(game.Data.LocObj(cloc).Type).StructuralPts)     'Cast to Single
                End If
                game.Data.LocObj(cloc).Type = loctype
                game.Data.LocObj(cloc).People = ppl
                game.Data.LocObj(cloc).StructuralPts = CInt(structratio * game.Data.LocTypeObj(loctype).StructuralPts)
                If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 And game.Data.LocTypeObj(loctype).OverdrawSpriteNr > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
                End If
                If game.Data.LocTypeObj(loctype).PictureLT > -1 And game.Data.LocTypeObj(loctype).PictureSprite > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = game.Data.LocTypeObj(loctype).PictureLT
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = game.Data.LocTypeObj(loctype).PictureSprite
                End If
                If game.Data.LocTypeObj(loctype).isSupplyBase = True Then
                    game.Data.LocObj(cloc).supply = game.Data.LocTypeObj(loctype).maxSupply
                    game.Data.LocObj(cloc).fuel = game.Data.LocTypeObj(loctype).maxFuel
                    game.Data.LocObj(cloc).supplyBaseMode = 1
                    game.Data.LocObj(cloc).supplyBaseFixed = 0
                Else
                    game.Data.LocObj(cloc).supply = 0
                    game.Data.LocObj(cloc).fuel = 0
                    game.Data.LocObj(cloc).supplyBaseMode = 0
                    game.Data.LocObj(cloc).supplyBaseFixed = 0
                End If
                ' On a type change only a datastring longer than one character renames the
                ' location; random naming is not applied here.
                If Len(datastring) > 1 Then game.Data.LocObj(cloc).Name = datastring
            End If
            ' For each subformation of each unit on the hex (read from map 0), entrenchment is
            ' raised to at least the landscape's DefBonus plus that of the location's picture
            ' landscape. It is then lowered to at most the matching DefBonusMax sum and finally
            ' capped at 9999. Example: minimum 20 + 10 = 30 and maximum 60 + 40 = 100 turn an
            ' entrenchment of 10 into 30 and one of 150 into 100.
            For i = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter        'set entrenchment
                tid = game.Data.MapObj(0).HexObj(x, y).UnitList(i)
                For mm = 0 To game.Data.UnitObj(tid).SFCount
                    tsf = game.Data.UnitObj(tid).SFList(mm)
                    ' The landscape is read after any overdraw above, so the bonuses come from the
                    ' hex's new terrain.
                    lastlandtype = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                    lastsfgroup = game.Data.SFTypeObj(game.Data.SFObj(tsf).Type).UnitGroup
                    elnr = CInt(game.Data.LandscapeTypeObj(lastlandtype).DefBonus(lastsfgroup))
                    If cloc > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(cloc).Type).PictureLT > -1 Then
                            elnr += CInt(game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(cloc).Type).PictureLT).DefBonus(lastsfgroup))
                        End If
                    End If
                    If elnr > game.Data.SFObj(tsf).CurrentEntrench Then
                        game.Data.SFObj(tsf).CurrentEntrench = elnr
                    End If
                    elnr = CInt(game.Data.LandscapeTypeObj(lastlandtype).DefBonusMax(lastsfgroup))
                    If cloc > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(cloc).Type).PictureLT > -1 Then
                            elnr += CInt(game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(cloc).Type).PictureLT).DefBonusMax(lastsfgroup))
                        End If
                    End If
                    If elnr < game.Data.SFObj(tsf).CurrentEntrench Then
                        game.Data.SFObj(tsf).CurrentEntrench = elnr
                    End If
                    If game.Data.SFObj(tsf).CurrentEntrench > 9999 Then game.Data.SFObj(tsf).CurrentEntrench = 9999
                Next
            Next
        End If

    End Sub

End Class
