' Carries out engineer and logistics orders on the shared game.Data model: building roads and
' bridges across a hex side, trying to blow bridges or damage locations, and disbanding or
' upgrading troops. It also holds per-turn helpers for location recovery, readiness caps at
' damaged ports and airfields, and the victory-point winner check. The order methods change hex
' sides, subformation AP and EP, and regime slots in place, then report through an OrderResult and
' game.EditObj.FeedBackString. Every hex-side change is written to both hexes: HexNeighbourSameMap
' takes the 0-based facing plus one, and HexFacing minus one gives the matching side index on the
' neighbour. History entries are added only after StepNr is incremented and HisDefBattleReport is
' cleared.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class ProcessingClass
	
    ''' <summary>
    ''' Builds a bridge, a road or both on side facing of hex (x,y) and always returns OK. It prices
    ''' the work, samples the unit's move AP cost into the neighbour before (ap1) and after (ap2)
    ''' changing the sides, charges AP and engineer points to every subformation, then either logs
    ''' the work in place or moves the unit across. It finishes with feedback, any conquest card on
    ''' the start hex and the optional construction event.
    ''' </summary>
    Function [BuildInfra](ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As OrderResult
        Dim IsBridge As Boolean
        Dim IsRoad As Boolean
        Dim BridgeCost As Integer
        Dim i As Integer
        Dim Vp As Single
        Dim s As String
        Dim ap1, ap2 As Integer
        Dim ep As Integer
        Dim neighbour, lt As Integer
        Dim r1 As OrderResult
        Dim r As Coordinate
        Dim c As Coordinate
        Dim strTmp As String
        r1 = New OrderResult
        r1.OK = True

        ' Bridge and road
        r = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        ' The landscape of the destination hex, not the start hex, scales every cost below.
        lt = game.Data.MapObj(map).HexObj(r.x, r.y).LandscapeType

        BridgeCost = 0
        IsBridge = False
        ' A river on this side means a bridge is built. Its cost is the destination road cost
        ' modifier times BridgeObj(0).EPCost times the river's bridge modifier; for example 2 × 10
        ' × 1.5 = 30 engineer points.
        If game.Data.MapObj(map).HexObj(x, y).RiverType(facing) > -1 Then
            BridgeCost = game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier
            IsBridge = True
        End If
        IsRoad = False
        ' With no road on the side, a road of type RuleVar(32) is laid. Its cost is only used when
        ' no bridge cost was set, so a bridge-plus-road job is priced as a bridge.
        If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
            If BridgeCost = 0 Then BridgeCost = game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost
            IsRoad = True
        Else
            ' An existing road counts as roadwork only if it is of type RuleVar(821) and an
            ' upgrade type RuleVar(820) is defined. Any other existing road leaves IsRoad False.
            If game.Data.RuleVar(821) = game.Data.MapObj(map).HexObj(x, y).RoadType(facing) And game.Data.RuleVar(820) > -1 Then
                If BridgeCost = 0 Then BridgeCost = game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.RoadTypeObj(game.Data.RuleVar(820)).EPCost
                IsRoad = True
            End If
        End If

        r = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)

        ' Sampled before any side is changed, so ap1 is the cost of crossing without the new
        ' bridge or road.
        c = game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, x, y, map, r.x, r.y, r.map, False, False, False, False, False, False, False, False, -1, 0, 1, False, 0, -1, False, 0)
        ap1 = c.x
        If IsBridge = True Then
            ' HexFacing is 1-based, so subtracting one gives the neighbour's side index that faces
            ' back to (x,y).
            neighbour = game.HandyFunctionsObj.HexFacing(r.x, r.y, r.map, x, y, map) - 1

            ' Rebuilding over a bridge that already has a nonzero BridgeType resets the type to 0
            ' on both sides.
            If game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = True And game.Data.MapObj(map).HexObj(x, y).BridgeType(facing) > 0 Then
                game.Data.MapObj(map).HexObj(x, y).BridgeType(facing) = 0
                game.Data.MapObj(map).HexObj(r.x, r.y).BridgeType(neighbour) = 0
            End If

            game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = True
            game.Data.MapObj(map).HexObj(r.x, r.y).Bridge(neighbour) = True
            'Remove resource cost
            If game.Data.RuleVar(822) > -1 Then
                ' When RuleVar(822) names a regime slot, the current turn's regime pays
                ' RuleVar(825) times the river's bridge modifier from that slot.
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) -= game.Data.RuleVar(825) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier
            End If
        End If
        If IsRoad = True Then
            neighbour = game.HandyFunctionsObj.HexFacing(r.x, r.y, r.map, x, y, map) - 1
            ' This branch covers a new road and also a bridge over an existing RuleVar(821) road.
            ' In the latter case the road type is left unchanged but RuleVar(823) is still
            ' charged.
            If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Or IsBridge = True Then
                If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
                    game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = game.Data.RuleVar(32)
                    game.Data.MapObj(map).HexObj(r.x, r.y).RoadType(neighbour) = game.Data.RuleVar(32)
                End If
                'Remove resource cost
                If game.Data.RuleVar(822) > -1 Then
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) -= game.Data.RuleVar(823)
                End If
            Else
                'Replacing road by road type 2
                game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = game.Data.RuleVar(820)
                game.Data.MapObj(map).HexObj(r.x, r.y).RoadType(neighbour) = game.Data.RuleVar(820)
                'Remove resource cost
                If game.Data.RuleVar(822) > -1 And IsBridge = False Then
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(822)) -= game.Data.RuleVar(824)
                End If
            End If
        End If

        ' Sampled after the sides were changed, so ap2 reflects crossing over the new bridge or
        ' road.
        c = game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, x, y, map, r.x, r.y, r.map, False, False, False, False, False, False, False, False, -1, 0, 2, False, 0, -1, False, 0)
        ap2 = c.x
        ep = 0
        ' Subformations whose type has engineer points pay ap1, the others pay ap2, and AP is
        ' floored at 0. ep totals the engineer points held by the whole unit; neighbour is reused
        ' here as a subformation index.
        For i = 0 To game.Data.UnitObj(unr).SFCount
            neighbour = game.Data.UnitObj(unr).SFList(i)

            'Remove ap
            If game.Data.SFTypeObj(game.Data.SFObj(neighbour).Type).EP > 0 Then
                game.Data.SFObj(neighbour).Ap = game.Data.SFObj(neighbour).Ap - ap1
            Else
                game.Data.SFObj(neighbour).Ap = game.Data.SFObj(neighbour).Ap - ap2
            End If
            If game.Data.SFObj(neighbour).Ap < 0 Then game.Data.SFObj(neighbour).Ap = 0
            ep = ep + game.Data.SFObj(neighbour).EP
        Next

        'Remove ep from sfs
        Vp = BridgeCost / ep
        If Vp > 1 Then Vp = 1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            neighbour = game.Data.UnitObj(unr).SFList(i)
            game.Data.SFObj(neighbour).EP = game.Data.SFObj(neighbour).EP - game.Data.SFObj(neighbour).EP * Vp
            ' Under RuleVar(483) with Product 6 or more, an AI regime building a bridge loses all
            ' engineer points.
            If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI = True And IsBridge = True Then
                If game.Data.RuleVar(483) > 0 And game.Data.Product >= 6 Then game.Data.SFObj(neighbour).EP = 0
            End If
        Next

        'Create construction event in history
        If game.Data.RuleVar(483) > 0 And game.Data.Product >= 6 Then
            game.Data.StepNr = game.Data.StepNr + 1
            game.EditObj.HisDefBattleReport = Nothing
            s = game.Data.UnitObj(unr).Name & " Constructs road..."
            If IsBridge = True Then s = game.Data.UnitObj(unr).Name & " Constructs bridge..."
            game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, map, game.Data.Turn, 2, 0, unr, Nothing, -1, s, -1, -1, False, "", "", -1)
        Else
            'Move unit
            game.Data.MapObj(map).HexObj(x, y).RemoveUnitFromList(unr)
            game.Data.StepNr = game.Data.StepNr + 1
            game.EditObj.HisDefBattleReport = Nothing
            s = game.Data.UnitObj(unr).Name & " Constructs road..."
            If IsBridge = True Then s = game.Data.UnitObj(unr).Name & " Constructs bridge..."
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.Turn, 2, 0, unr, Nothing, -1, s, -1, -1, False, "", "", -1)
            game.Data.MapObj(map).HexObj(r.x, r.y).AddUnitToList(unr)
            game.Data.UnitObj(unr).X = r.x
            game.Data.UnitObj(unr).Y = r.y
            s = ""
            game.HandyFunctionsObj.HistoryAddHex(r.x, r.y, r.map, game.Data.Turn, 2, 0, unr, Nothing, -1, s, -1, -1, False, "", "", -1)
            game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(x, y, map, r.x, r.y, r.map, game.Data.UnitObj(unr).Regime, unr, True, True, True, 0)
        End If

        ' Feedback is only written for bridges, so pure roadwork leaves it empty. An ap1 of 999 or
        ' more is shown as "all".
        game.EditObj.FeedBackString = ""
        If IsBridge = True Then
            strTmp = ap1.ToString
            If ap1 >= 999 Then strTmp = "all"
            If game.Data.Product >= 6 Then
                game.EditObj.FeedBackString = "Bridge constructed! Cost was " & Trim(Str(BridgeCost)) & " engineer points."
            Else
                game.EditObj.FeedBackString = "Bridge constructed! Cost was " & strTmp & " action points and " & Trim(Str(BridgeCost)) & " engineer points."
            End If
        End If

        'Conquest card play
        If game.Data.MapObj(map).HexObj(x, y).CardUponConquest > -1 Then
            game.EditObj.AreaX = x
            game.EditObj.AreaY = y
            game.EditObj.AreaMap = map
            If game.Data.RegimeObj(game.Data.Turn).AI Then
                PlayCard(game.Data.MapObj(map).HexObj(x, y).CardUponConquest)
            Else
                game.EditObj.DoCardSlot = game.Data.MapObj(map).HexObj(x, y).CardUponConquest
            End If
        End If

        'Construct road event
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If

        Return r1
    End Function
	
    ''' <summary>
    ''' Tries to destroy the bridge on side facing of (x,y) through a random contest between a blow
    ''' score and a bridge defence score. Win or lose, every subformation of the unit loses 50 AP
    ''' and all engineer points. OK is True only when the bridge falls.
    ''' </summary>
    Function [BlowBridge](ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As OrderResult
        Dim v As Integer
        Dim i As Integer
        Dim miblow, nblow As Integer
        Dim nstop As Integer
        Dim gar1 As Integer
        Dim gar2 As Integer
        Dim BridgeCost As Integer
        Dim neighbour As Integer
        Dim TopPts As Integer
        Dim TopBrake As Integer
        Dim TotalTopBrake As Integer
        Dim r As OrderResult
        Dim c As Coordinate

        r = New OrderResult

        'Bridge needs to be destroyed
        c = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)

        neighbour = game.HandyFunctionsObj.HexFacing(c.x, c.y, c.map, x, y, map) - 1

        miblow = Int(game.HandyFunctionsObj.GetBlowBridgePts(unr))

        ' The base defence is RuleVar(7) times the river's bridge modifier, truncated by Int.
        BridgeCost = Int(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier)

        game.EditObj.FeedBackString = ""
        TotalTopBrake = 0
        'Enemy units near effect
        If game.Data.Product >= 6 Then
            ' With Product 6 or more and the far hex held by another regime, defence rises by the
            ' percentage of far-side power to near-side power, capped at 1000%. Example: 50 far
            ' against 200 near gives 25%, so a defence of 40 becomes 50. If the near side has no
            ' power, the full 1000% applies.
            If game.Data.MapObj(0).HexObj(c.x, c.y).Regime <> game.Data.Turn And game.Data.MapObj(0).HexObj(c.x, c.y).Regime > -1 Then
                'Find out how enemy units at location effects brake
                TopPts = 0
                For i = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                    TopPts = TopPts + game.HandyFunctionsObj.GetPowerPtsAbsolute(game.Data.MapObj(0).HexObj(x, y).UnitList(i), False, True)
                Next
                TopBrake = 0
                For i = 0 To game.Data.MapObj(0).HexObj(c.x, c.y).UnitCounter
                    TopBrake = TopBrake + game.HandyFunctionsObj.GetPowerPtsAbsolute(game.Data.MapObj(0).HexObj(c.x, c.y).UnitList(i), False, True)
                Next
                TotalTopBrake = 0
                If TopPts > 0 Then
                    TotalTopBrake = (100 * TopBrake) / TopPts
                Else
                    TotalTopBrake = 1000
                End If
                If TotalTopBrake > 1000 Then TotalTopBrake = 1000
                TopBrake = TopBrake
                If TotalTopBrake > 0 Then
                    BridgeCost = BridgeCost + BridgeCost * TotalTopBrake / 100
                    game.EditObj.FeedBackString = "Due to enemy troops on opposite side of the bridge def score increased with +" & TotalTopBrake.ToString & "%. "
                End If
            End If
        End If

        ' The unrolled maxima are kept only so the feedback can show them.
        nblow = miblow
        nstop = BridgeCost

        ' Each score is a uniform integer from 0 to one below its maximum. For an AI regime, the
        ' higher of two blow rolls is kept.
        gar1 = Int(miblow * Rnd())
        miblow = Int(miblow * Rnd())
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            If gar1 > miblow Then miblow = gar1
        End If

        ' For an AI regime, the lower of two defence rolls is kept, so AI attempts are favoured on
        ' both rolls.
        gar2 = Int(BridgeCost * Rnd())
        BridgeCost = Int(BridgeCost * Rnd())
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            If gar2 < BridgeCost Then BridgeCost = gar2
        End If

        game.EditObj.FeedBackString = game.EditObj.FeedBackString & "Blow attempt score = " & Str(miblow) & " (max " & Trim(Str(nblow)) & "), Bridge def score = " & Str(BridgeCost) & " (max " & Trim(Str(nstop)) & ")"

        ' A tie goes to the attacker. The bridge flag is cleared on both matching sides.
        If miblow >= BridgeCost Then
            game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = False
            game.Data.MapObj(map).HexObj(c.x, c.y).Bridge(neighbour) = False

            For i = 0 To game.Data.UnitObj(unr).SFCount
                v = game.Data.UnitObj(unr).SFList(i)
                game.Data.SFObj(v).Ap = game.Data.SFObj(v).Ap - 50
                game.Data.SFObj(v).EP = 0
                If game.Data.SFObj(v).Ap < 0 Then game.Data.SFObj(v).Ap = 0
            Next

            game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Bridge destroyed."
            r.OK = True
            ' Bridge destructed

            game.Data.StepNr = game.Data.StepNr + 1
            game.EditObj.HisDefBattleReport = Nothing
            ' The history entry is filed under the unit's regime with no unit attached.
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, "Bridge is blown at " & x.ToString & "," & y.ToString & ".", -1, -1, False, "", "", -1)

        Else
            For i = 0 To game.Data.UnitObj(unr).SFCount
                v = game.Data.UnitObj(unr).SFList(i)
                game.Data.SFObj(v).Ap = game.Data.SFObj(v).Ap - 50
                game.Data.SFObj(v).EP = 0
                If game.Data.SFObj(v).Ap < 0 Then game.Data.SFObj(v).Ap = 0
            Next

            game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Bridge survives."
            r.OK = False

            game.Data.StepNr = game.Data.StepNr + 1
            game.EditObj.HisDefBattleReport = Nothing
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, "Failed attempt to blow bridge at " & x.ToString & "," & y.ToString & ".", -1, -1, False, "", "", -1)
        End If

        Return r
    End Function
	
    ''' <summary>
    ''' Caps readiness at a damaged location to its structural percentage, floored at RuleVar(60).
    ''' Theater 1 subformations are capped at ports, and theater 2 subformations at airfields.
    ''' </summary>
    Sub MaxReadinessRule(ByVal unr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim Map As Integer
        Dim loc As Integer
        Dim locType As Integer
        Dim sf As Integer
        Dim SFType As Integer
        Dim sfc As Integer
        Dim strengthPcnt As Integer
        Dim sp As Integer
        Dim spMax As Integer

        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        Map = game.Data.UnitObj(unr).Map

        ' Units that are not on the map (X or Y is -1) are skipped.
        If x = -1 Or y = -1 Then Exit Sub

        loc = game.Data.MapObj(Map).HexObj(x, y).Location

        If loc > -1 Then
            locType = game.Data.LocObj(loc).Type
            sp = game.Data.LocObj(loc).StructuralPts
            spMax = game.Data.LocTypeObj(locType).StructuralPts
            ' With Product 6 or more, invincible location types always count as undamaged.
            If game.Data.Product >= 6 Then
                If game.Data.LocTypeObj(locType).Invincible = True Then
                    sp = spMax
                End If
            End If
            If spMax > 0 Then
                ' Example: 30 of 120 points gives 25; with RuleVar(60) at 50 the cap becomes 50. A
                ' type with 0 maximum points counts as 100, so no cap applies.
                strengthPcnt = Int(100 * (sp / spMax))
            Else
                strengthPcnt = 100
            End If
            If strengthPcnt < game.Data.RuleVar(60) Then strengthPcnt = game.Data.RuleVar(60)

            ' At 100 or above no readiness is lowered. Readiness is only reduced here, never
            ' raised.
            If strengthPcnt < 100 Then
                For sfc = 0 To game.Data.UnitObj(unr).SFCount
                    sf = game.Data.UnitObj(unr).SFList(sfc)
                    SFType = game.Data.SFObj(sf).Type

                    If game.Data.LocTypeObj(locType).IsPort = True And game.Data.SFTypeObj(SFType).Theater = 1 Then
                        If game.Data.SFObj(sf).Rdn > strengthPcnt Then game.Data.SFObj(sf).Rdn = strengthPcnt
                    End If
                    ' A location counts as an airfield through either its type or its own
                    ' isAirfield flag.
                    If game.Data.LocTypeObj(locType).IsAirfield = True Or game.Data.LocObj(loc).isAirfield = True Then
                        If game.Data.SFTypeObj(SFType).Theater = 2 And game.Data.SFObj(sf).Rdn > strengthPcnt Then game.Data.SFObj(sf).Rdn = strengthPcnt
                    End If
                Next
            End If
            If strengthPcnt < game.Data.RuleVar(60) Then strengthPcnt = game.Data.RuleVar(60)
        End If
    End Sub
	
    ''' <summary>
    ''' Damages the location at (x,y) by a random amount up to the unit's blow points, which may
    ''' destroy it or knock it out. Every subformation then loses 50 AP and all engineer points, the
    ''' production prognosis is refreshed, and OK is always True. The hex must hold a location,
    ''' because loc is used as an index without a -1 check.
    ''' </summary>
    Function [BlowLocation](ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim i As Integer
        Dim v As Integer
        Dim loc As Integer
        Dim locType As Integer
        Dim gar As Integer
        Dim miblow As Integer
        Dim r As OrderResult
        Dim blowpts As Integer


        r = New OrderResult

        'Location needs to be damaged
        blowpts = Int(game.HandyFunctionsObj.GetBlowBridgePts(unr))

        loc = game.Data.MapObj(map).HexObj(x, y).Location
        locType = game.Data.LocObj(loc).Type

        miblow = game.HandyFunctionsObj.GetBlowBridgePts(unr)
        ' Invincible location types take no damage, but the unit still pays its AP and engineer
        ' points below.
        If game.Data.LocTypeObj(locType).Invincible = False Then
            gar = Int(miblow * Rnd())

            game.EditObj.FeedBackString = "Loc has " & Str(game.Data.LocObj(loc).StructuralPts) & "pts. Dam done to loc: " & Trim(Str(gar)) & "."
            game.Data.LocObj(loc).StructuralPts = game.Data.LocObj(loc).StructuralPts - gar
            ' Below 1 point, an OnDestructLT of -1 or more makes the location vanish and replaces
            ' the hex landscape and sprite, and -2 removes it while keeping the terrain. Any other
            ' value keeps the location knocked out at 0. Example: 10 points minus a roll of 12
            ' gives -2.
            If game.Data.LocObj(loc).StructuralPts < 1 Then
                If game.Data.LocTypeObj(locType).OnDestructLT > -1 Then
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc destroyed!"
                    game.Data.MapObj(map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).LandscapeType = game.Data.LocTypeObj(locType).OnDestructLT
                    game.Data.MapObj(map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).SpriteNr = game.Data.LocTypeObj(locType).OnDestructSpriteNr
                    game.Data.RemoveLoc(loc)
                ElseIf game.Data.LocTypeObj(locType).OnDestructLT = -2 Then
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc destroyed!"
                    game.Data.RemoveLoc(loc)
                Else
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc is knocked out!"
                    game.Data.LocObj(loc).StructuralPts = 0
                End If
            Else
                game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc down to " & Trim(Str(game.Data.LocObj(loc).StructuralPts)) & " pts."
            End If
        End If
        For i = 0 To game.Data.UnitObj(unr).SFCount
            v = game.Data.UnitObj(unr).SFList(i)
            game.Data.SFObj(v).Ap = game.Data.SFObj(v).Ap - 50
            game.Data.SFObj(v).EP = 0
            If game.Data.SFObj(v).Ap < 0 Then game.Data.SFObj(v).Ap = 0
        Next
        ' Rerun because losing or knocking out a location can change production.
        LocationProductionPrognosis()

        r.OK = True

        Return r
    End Function
	
	''' <summary>
	''' Declares the lowest-numbered regime whose VP reaches VPWin as the winner. It does nothing
	''' once a winner is set, when VPWin is -1, or when a PBEM draw is flagged.
	''' </summary>
	Sub CheckForWinner()
		Dim i As Integer
		
		If game.Data.Winner > - 1 Then Exit Sub
		If game.Data.VPWin = - 1 Then Exit Sub
		If game.Data.PbemDrawGame > 0 Then Exit Sub
		
		For i = 0 To game.Data.RegimeCounter
			If game.HandyFunctionsObj.GetRegimeVP(i) >= game.Data.VPWin Then
				game.Data.Winner = i
				Exit For
			End If
		Next 
	End Sub
	
    ''' <summary>
    ''' For every location whose hex is held by regnr, adds AutoRecoverPts up to the type maximum.
    ''' When RuleVar(250) is 1 and the owner is an AI regime, it adds an extra third of the maximum.
    ''' Supply bases are then limited by their stocks. The result is recorded as
    ''' startTurnStructuralPts.
    ''' </summary>
    Sub [DoAutoRecoverLocations](ByVal regnr As Integer)
        Dim loc As Integer
        Dim strengthPcnt As Single
        Dim strengthNew As Integer
        Dim locType As Integer
        Dim canRecoverLoc As Boolean

        ' A LocCounter of -1 means there are no locations.
        If game.Data.LocCounter = -1 Then Exit Sub

        'Loc recovers ...
        For loc = 0 To game.Data.LocCounter
            If game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime = regnr Then
                locType = game.Data.LocObj(loc).Type
                canRecoverLoc = True
                'Can no longer repair loc, as there is no supply reserves left ...
                If game.Data.LocTypeObj(locType).isSupplyBase = True Then
                    If game.Data.LocObj(loc).supplyBaseMode >= 3 Then
                        canRecoverLoc = False
                    End If
                End If
                'Auto recovery bofore supply/fuel stuff is taken into consideration.
                If canRecoverLoc = True Then
                    If game.Data.LocObj(loc).StructuralPts < game.Data.LocTypeObj(locType).StructuralPts Then
                        game.Data.LocObj(loc).StructuralPts = game.Data.LocObj(loc).StructuralPts + game.Data.LocTypeObj(locType).AutoRecoverPts
                        ' Ownership is read from the hex's regime. The AI bonus adds 0.33 of the
                        ' type maximum, and the clamp right after keeps the total within that
                        ' maximum.
                        If game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime > -1 AndAlso game.Data.RegimeObj(game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime).AI = True AndAlso game.Data.RuleVar(250) = 1 Then 'Cheat for ai
                            game.Data.LocObj(loc).StructuralPts = game.Data.LocObj(loc).StructuralPts + game.Data.LocTypeObj(locType).StructuralPts * 0.33
                        End If
                        If game.Data.LocObj(loc).StructuralPts > game.Data.LocTypeObj(locType).StructuralPts Then game.Data.LocObj(loc).StructuralPts = game.Data.LocTypeObj(locType).StructuralPts
                    End If
                End If

                'Supply/fuel effects on structural pts
                If game.Data.LocTypeObj(locType).isSupplyBase = True Then
                    If game.Data.LocObj(loc).supplyBaseMode >= 3 Then
                        game.Data.LocObj(loc).StructuralPts = 0
                    Else
                        strengthNew = game.Data.LocTypeObj(locType).StructuralPts
                        ' The cap is the better of the supply and fuel fill ratios. Example:
                        ' maximum 100, supply 40/100 and fuel 10/50 gives 0.4, so the points are
                        ' capped at 40. This can only lower points, never raise them.
                        strengthPcnt = System.Math.Max(game.Data.LocObj(loc).supply / game.Data.LocTypeObj(locType).maxSupply, game.Data.LocObj(loc).fuel / game.Data.LocTypeObj(locType).maxFuel)
                        strengthNew = Math.Floor(strengthNew * strengthPcnt)
                        If strengthNew < game.Data.LocObj(loc).StructuralPts Then game.Data.LocObj(loc).StructuralPts = strengthNew
                    End If
                End If
                ' The snapshot is taken after recovery and supply limits, so it matches the value
                ' carried into the turn.
                game.Data.LocObj(loc).startTurnStructuralPts = game.Data.LocObj(loc).StructuralPts
            End If
        Next 'Loc loop
    End Sub
	
	''' <summary>
	''' Removes subformation sfnr from unit unr and returns OK. When RuleVar(861) is positive, it
	''' refunds the build cost of the first item type whose IsSFType matches the subformation's type
	''' into the current regime's slots. ErrorString carries the refund message, not an error.
	''' </summary>
	Function DoDisband(ByVal unr As Integer, ByVal sfnr As Integer) As OrderResult
		Dim i As Integer
		Dim j As Integer
		Dim r1 As Integer
		Dim resType As Integer
        Dim resCost As Integer
        Dim r As OrderResult
		
		r = New OrderResult
		
		r.OK = True
		r.ErrorString = ""
		
		'Add resources gained by disbanding
		If game.Data.RuleVar(861) > 0 Then
			j = game.Data.SFObj(sfnr).Type
			For i = 0 To game.Data.ItemTypeCounter
				If game.Data.ItemTypeObj(i).IsSFType = j Then
                    Dim productionsIgnored As Integer = 0
					' An item type has five cost slots, and -1 marks an unused one. Example: slot
					' cost 3 per item, Qty 4 and RuleVar(861) of 2 refunds 24. productionsIgnored
					' counts used slots only to start the message and insert commas.
					For r1 = 0 To 4
						If game.Data.ItemTypeObj(i).RegimeSlotsCost(r1) > - 1 Then
                            productionsIgnored = productionsIgnored + 1
                            resType = game.Data.ItemTypeObj(i).RegimeSlotsCost(r1)
                            resCost = game.Data.ItemTypeObj(i).RegimeSlotsCostQty(r1) * game.Data.SFObj(sfnr).Qty
                            resCost = resCost * game.Data.RuleVar(861)

                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(resType) += resCost
                            If productionsIgnored = 1 Then r.ErrorString = "Disbanding provided the following recycled resources: "
                            If productionsIgnored > 1 Then r.ErrorString = r.ErrorString & ", "

                            r.ErrorString = r.ErrorString & Trim(Str(resCost)) & "x " & game.Data.RegimeSlotName(resType)
						End If
					Next
					' Only the first matching item type is refunded.
					Exit For
				End If
            Next
		End If
		
		LocationProductionPrognosis()
		
		'Remove stacking values
		game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, - 1, - 1, - 1, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)

        ' The unit's recon, ZOC and stacking effect is removed from its hex before RemoveSF and
        ' reapplied afterwards. This way the hex values reflect the smaller unit instead of its
        ' old composition.
        game.Data.RemoveSF(sfnr) 'Remove sf from combat units list in unitclass
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(- 1, - 1, - 1, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)

        Return r
    End Function
	
    ''' <summary>
    ''' Disbands a whole unit and grants research points to the current turn's regime: RuleVar(47)
    ''' for an HQ and RuleVar(46) otherwise. Removing an HQ also multiplies the readiness of
    ''' subformations with Theater below 1 in its direct non-HQ subordinates by RuleVar(48). The
    ''' unit is removed last.
    ''' </summary>
    Sub DoDisbandUnit(ByVal unr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim sfc As Integer
        Dim sf As Integer
        Dim maxunrcount As Integer
        Dim maxsfcount As Integer

        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y

        'Add diplomacy points !
        'On map
        If game.Data.UnitObj(unr).IsHQ = True Then
            maxunrcount = game.Data.UnitCounter
            For i = 0 To maxunrcount
                ' Only units with at least one subformation and this unit as their direct HQ are
                ' affected. Deeper levels are not traversed.
                If game.Data.UnitObj(i).SFCount > -1 AndAlso game.Data.UnitObj(i).HQ = unr AndAlso game.Data.UnitObj(i).IsHQ = False Then
                    maxsfcount = game.Data.UnitObj(i).SFCount
                    For sfc = 0 To maxsfcount
                        sf = game.Data.UnitObj(i).SFList(sfc)
                        If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater < 1 Then
                            game.Data.SFObj(sf).Rdn = game.Data.SFObj(sf).Rdn * game.Data.RuleVar(48)
                        End If
                    Next
                End If
            Next i
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + game.Data.RuleVar(47)
        Else
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + game.Data.RuleVar(46)
        End If
        game.Data.RemoveUnit(unr, game, False)
    End Sub

    ''' <summary>
    ''' Converts qty troops of subformation sfnr's type into its UpgradeToo type within unit unr.
    ''' The new troops keep the old people, experience, readiness, morale, entrenchment, modifiers
    ''' and move type. The same quantity of the old type is then removed, and the CanUpgradeCost
    ''' result is taken from the HQ's supply.
    ''' </summary>
    Function [DoUpgrade](ByVal unr As Integer, ByVal sfnr As Integer, ByVal qty As Integer, ByVal hq As Integer) As OrderResult
        Dim SFGroup As Integer
        Dim SFType As Integer
        Dim r As OrderResult
        Dim cost As Integer

        r = New OrderResult

        ' A zero quantity returns a fresh OrderResult with nothing changed and OK not set.
        If qty = 0 Then
            Return r
        End If

        r.OK = True

        SFGroup = 0
        SFType = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo

        'Add upgraded type
        game.HandyFunctionsObj.AddTroops3(unr, SFType, game.Data.SFObj(sfnr).People, qty, game.Data.SFObj(sfnr).Xp, game.Data.SFObj(sfnr).Rdn, 0, game.Data.SFObj(sfnr).Mor, -1, game.Data.SFObj(sfnr).CurrentEntrench, game.Data.SFObj(sfnr).OffMod, game.Data.SFObj(sfnr).DefMod, game.Data.SFObj(sfnr).MoveType, 0, 100)

        'Remove old type
        game.HandyFunctionsObj.RemoveTroops(unr, game.Data.SFObj(sfnr).Type, game.Data.SFObj(sfnr).People, qty, game.Data.SFObj(sfnr).MoveType)

        'Add resource usage
        cost = game.HandyFunctionsObj.CanUpgradeCost(sfnr, unr, qty)
        ' An hq of -1 means no supply is charged.
        If hq > -1 Then
            game.Data.UnitObj(hq).Supply = game.Data.UnitObj(hq).Supply - cost
        End If


        Return r
    End Function

End Class
