' Runs the per-regime turn-start work on the shared game.Data and game.EditObj state: it resets
' stats-screen selections and records extra statistics, rebuilds fog of war, recon and ZOC, runs
' repeated ZOC conquest sweeps, and applies entrenchment and fieldwork, morale recovery or loss,
' training and per-turn flag resets. Most routines take a regime number but some also test
' game.Data.Turn, so results depend on whose turn it is. SetInitialReconAndZOC ends by calling
' SpottedAndIdentifiedUpdate, so unit visibility flags follow the fresh recon values. DoEntrench
' reads DidMove and DidAttack, so it must run before ClearTempUnitVariables clears them, or every
' unit would count as stationary.
Option Strict On

Imports System.Math

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Resets every stats-screen selection to -1: 9 subtabs, 9x19 pages, and the stats tab and
    ''' item. It then copies up to three regime slot values into ExtraStat columns 0 to 2 for the
    ''' current round.
    ''' </summary>
    Public Sub SetExtraStat(ByVal regnr As Integer)
        For j As Integer = 0 To 8
            game.EditObj.uds_subtab(j) = -1
            For k As Integer = 0 To 18
                game.EditObj.uds_page(j, k) = -1
            Next
        Next
        game.EditObj.statsTab_tab = -1
        game.EditObj.statsTab_item = -1
        ' A rule variable of 0 or less leaves that column unset. For example, RuleVar(650)=4
        ' stores RegimeSlot(4) in ExtraStat(0, Round).
        If game.Data.RuleVar(650) > 0 Then game.Data.RegimeObj(regnr).ExtraStat(0, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(CInt(game.Data.RuleVar(650)))
        If game.Data.RuleVar(651) > 0 Then game.Data.RegimeObj(regnr).ExtraStat(1, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(CInt(game.Data.RuleVar(651)))
        If game.Data.RuleVar(652) > 0 Then game.Data.RegimeObj(regnr).ExtraStat(2, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(CInt(game.Data.RuleVar(652)))
    End Sub

    ''' <summary>
    ''' Rebuilds one regime's view of every map in four sweeps: reset, per-hex recon and ZOC, a
    ''' guaranteed radius-1 recon around owned hexes, then visibility memory. Each sweep reads what
    ''' the earlier one wrote, so their order matters.
    ''' </summary>
    Public Sub SetInitialReconAndZOC(ByVal regnr As Integer)
        Dim ml, mw As Integer
        For i = 0 To game.Data.MapCounter
            game.Data.MapObj(i).CanSee = False
            For j = 0 To game.Data.MapObj(i).MapWidth
                For k = 0 To game.Data.MapObj(i).MapHeight
                    If game.Data.ShrowdOn Then
                        ' The default indexer holds the regime's visibility flag. With shroud on,
                        ' everything starts hidden (0); otherwise everything starts visible (1).
                        game.Data.MapObj(i).HexObj(j, k)(regnr) = 0
                    Else
                        game.Data.MapObj(i).HexObj(j, k)(regnr) = 1
                    End If
                    game.Data.MapObj(i).HexObj(j, k).ReconPts(regnr) = 0
                    game.Data.MapObj(i).HexObj(j, k).ZocPts(regnr) = 0
                    ' MaxRecon, MaxLos and MaxObstruct are not per regime, so this call wipes
                    ' whatever values another regime left behind.
                    game.Data.MapObj(i).HexObj(j, k).MaxRecon = 0
                    game.Data.MapObj(i).HexObj(j, k).MaxLos = 0
                    game.Data.MapObj(i).HexObj(j, k).MaxObstruct = 0
                Next
            Next
        Next
        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    ' Fills ReconPts and ZocPts for this regime hex by hex, on top of the zeros
                    ' set above.
                    game.HandyFunctionsObj.SetHexReconAndZOC(x, y, m, regnr)
                Next
            Next
        Next
        For m = 0 To game.Data.MapCounter
            For ml = 0 To game.Data.MapObj(m).MapWidth
                For mw = 0 To game.Data.MapObj(m).MapHeight
                    Dim ishere As Integer = 0
                    ' A map counts as seeable if the regime has ever recorded a landscape there
                    ' (LastLT at or above 0).
                    If game.Data.MapObj(m).HexObj(ml, mw).LastLT(regnr) > -1 Then
                        game.Data.MapObj(m).CanSee = True
                    End If
                    If game.Data.MapObj(m).HexObj(ml, mw).Regime = regnr Then
                        ishere = 1
                    End If
                    If game.Data.MapObj(m).HexObj(ml, mw).Regime > -1 Then
                        ' When RuleVar(328) is 1, hexes held by a regime with relation value 2
                        ' also get the guaranteed recon, as if owned.
                        If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(m).HexObj(ml, mw).Regime) = 2 And game.Data.RuleVar(328) = 1 Then
                            ishere = 1
                        End If
                    End If
                    If ishere = 1 Then
                        ' Recon is only raised, never lowered, to RuleVar(8). For example, with
                        ' RuleVar(8)=2, a hex at 1 becomes 2 and a hex at 3 stays 3.
                        If game.Data.RuleVar(8) > game.Data.MapObj(m).HexObj(ml, mw).ReconPts(regnr) Then
                            game.Data.MapObj(m).HexObj(ml, mw).ReconPts(regnr) = CInt(game.Data.RuleVar(8))
                            game.Data.MapObj(m).CanSee = True
                        End If
                        ' Direction numbers 1 to 6 cover all neighbours; a neighbour off the map
                        ' edge returns onmap False and is skipped.
                        For i = 1 To 6
                            Dim xy As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(ml, mw, m, i)
                            If xy.onmap Then
                                If game.Data.RuleVar(8) > game.Data.MapObj(m).HexObj(xy.x, xy.y).ReconPts(regnr) Then
                                    game.Data.MapObj(m).HexObj(xy.x, xy.y).ReconPts(regnr) = CInt(game.Data.RuleVar(8))
                                    game.Data.MapObj(m).CanSee = True
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Next
        For m = 0 To game.Data.MapCounter
            For ml = 0 To game.Data.MapObj(m).MapWidth
                For mw = 0 To game.Data.MapObj(m).MapHeight
                    ' Any hex with at least 1 recon point becomes visible, and its current
                    ' landscape, sprite and owner are stored as what the regime last saw. Unseen
                    ' hexes keep older memories.
                    If game.Data.MapObj(m).HexObj(ml, mw).ReconPts(regnr) >= 1 Then
                        game.Data.MapObj(m).HexObj(ml, mw)(regnr) = 1
                        game.Data.MapObj(m).HexObj(ml, mw).LastLT(regnr) = game.Data.MapObj(m).HexObj(ml, mw).LandscapeType
                        game.Data.MapObj(m).HexObj(ml, mw).LastSpr(regnr) = game.Data.MapObj(m).HexObj(ml, mw).SpriteNr
                        game.Data.MapObj(m).HexObj(ml, mw).LastReg(regnr) = game.Data.MapObj(m).HexObj(ml, mw).Regime
                    End If
                    ' MaxRecon ends up holding this regime's recon for every hex, seen or not.
                    ' SpottedAndIdentifiedUpdate reads it when this regime has the turn.
                    game.Data.MapObj(m).HexObj(ml, mw).MaxRecon = game.Data.MapObj(m).HexObj(ml, mw).ReconPts(regnr)
                Next
            Next
        Next
        ' Runs a full-map update with downgrades allowed, so units that lost recon can become
        ' unspotted.
        SpottedAndIdentifiedUpdate(regnr, -1, False)
    End Sub

    ''' <summary>
    ''' Sets or clears the unit-level Spotted and Identified flags for units not owned by regnr.
    ''' With tunr = -1 it covers every unit in every hex of map 0; with tunr at 0 or above it covers
    ''' only that unit; any other value does nothing. These are single flags per unit, so each call
    ''' overwrites what a call for another regime left. improveOnly=True allows flags to turn on but
    ''' never off.
    ''' </summary>
    Public Sub SpottedAndIdentifiedUpdate(ByVal regnr As Integer, Optional ByVal tunr As Integer = -1, Optional ByVal improveOnly As Boolean = False)
        ' The whole routine only acts when RuleVar(419) is positive, Product is at least 6 and the
        ' round is past 0.
        If game.Data.RuleVar(419) > 0 And game.Data.Product >= 6 And game.Data.Round > 0 Then
            If (tunr = -1) Then
                Dim mx, my As Integer
                For mx = 0 To game.Data.MapObj(0).MapWidth
                    For my = 0 To game.Data.MapObj(0).MapHeight
                        Dim localuc As Integer
                        Dim utoch As Integer
                        Dim regreconpts As Integer
                        For localuc = 0 To game.Data.MapObj(0).HexObj(mx, my).UnitCounter
                            utoch = game.Data.MapObj(0).HexObj(mx, my).UnitList(localuc)
                            If game.Data.UnitObj(utoch).Regime <> regnr Then
                                regreconpts = game.Data.MapObj(0).HexObj(mx, my).ReconPts(regnr)
                                ' On the regime's own turn, the hex's MaxRecon can stand in for a
                                ' lower ReconPts value.
                                If game.Data.Turn = regnr Then
                                    regreconpts = Max(regreconpts, game.Data.MapObj(0).HexObj(mx, my).MaxRecon)
                                End If
                                Dim unitscanseecoord As Coordinate
                                ' With fog of war off, a fixed level of 3 is used in y. It passes
                                ' the spotting test and also the identification test whenever
                                ' RuleVar(55) is 3 or less.
                                If game.Data.Round = 0 Or Not game.Data.FOWOn Then
                                    unitscanseecoord.x = 3
                                    unitscanseecoord.y = 3
                                Else
                                    unitscanseecoord = game.HandyFunctionsObj.GetReconMinusHide(utoch, game.Data.Turn, False)
                                End If
                                ' The ElseIf means an already-spotted unit is cleared when either
                                ' the recon level y or the hex recon drops below 1. For example,
                                ' y=2 with regreconpts=0 clears Spotted, but the same values would
                                ' not set it on a unit that is not yet spotted.
                                If unitscanseecoord.y >= 1 And Not game.Data.UnitObj(utoch).Spotted Then
                                    game.Data.UnitObj(utoch).Spotted = True
                                ElseIf game.Data.UnitObj(utoch).Spotted And (unitscanseecoord.y < 1 Or regreconpts < 1) And Not improveOnly Then
                                    game.Data.UnitObj(utoch).Spotted = False
                                End If
                                ' Identification needs y at RuleVar(55) or above, but it is lost
                                ' under the same below-1 conditions that clear Spotted.
                                If unitscanseecoord.y >= game.Data.RuleVar(55) And Not game.Data.UnitObj(utoch).Identified Then
                                    game.Data.UnitObj(utoch).Identified = True
                                ElseIf game.Data.UnitObj(utoch).Identified And (unitscanseecoord.y < 1 Or regreconpts < 1) And Not improveOnly Then
                                    game.Data.UnitObj(utoch).Identified = False
                                End If
                            End If
                        Next
                    Next
                Next
            ElseIf tunr > -1 Then
                ' Single-unit path with the same rules as the full scan, reading the hex at the
                ' unit's own X and Y on map 0.
                Dim utoch As Integer = tunr
                Dim mx As Integer = game.Data.UnitObj(utoch).X
                Dim my As Integer = game.Data.UnitObj(utoch).Y
                Dim regreconpts As Integer
                If game.Data.UnitObj(utoch).Regime <> regnr Then
                    regreconpts = game.Data.MapObj(0).HexObj(mx, my).ReconPts(regnr)
                    If game.Data.Turn = regnr Then
                        regreconpts = Max(regreconpts, game.Data.MapObj(0).HexObj(mx, my).MaxRecon)
                    End If
                    Dim unitscanseecoord As Coordinate
                    If game.Data.Round = 0 Or Not game.Data.FOWOn Then
                        unitscanseecoord.x = 3
                        unitscanseecoord.y = 3
                    Else
                        unitscanseecoord = game.HandyFunctionsObj.GetReconMinusHide(utoch, game.Data.Turn, False)
                    End If
                    If unitscanseecoord.y >= 1 And Not game.Data.UnitObj(utoch).Spotted Then
                        game.Data.UnitObj(utoch).Spotted = True
                    ElseIf game.Data.UnitObj(utoch).Spotted And (unitscanseecoord.y < 1 Or regreconpts < 1) And Not improveOnly Then
                        game.Data.UnitObj(utoch).Spotted = False
                    End If
                    If unitscanseecoord.y >= game.Data.RuleVar(55) And Not game.Data.UnitObj(utoch).Identified Then
                        game.Data.UnitObj(utoch).Identified = True
                    ElseIf game.Data.UnitObj(utoch).Identified And (unitscanseecoord.y < 1 Or regreconpts < 1) And Not improveOnly Then
                        game.Data.UnitObj(utoch).Identified = False
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls DoZOCConquest with the optional unit and hex arguments left at -1 for every hex of
    ''' every map. The whole sweep is repeated four times, so a change made on one pass is seen by
    ''' the next pass over hexes already visited.
    ''' </summary>
    Public Sub IntialZOCConquestCheck(ByVal regnr As Integer)
        Dim q As Integer
        For q = 0 To 3 '4 rounds of zoc conquest
            Dim x, y, m As Integer
            For m = 0 To game.Data.MapCounter
                For x = 0 To game.Data.MapObj(m).MapWidth
                    For y = 0 To game.Data.MapObj(m).MapHeight
                        game.HandyFunctionsObj.DoZOCConquest(x, y, m, regnr, -1, -1, -1)
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs in four ordered rounds over map 0: spend stored fieldwork points on repairs, spend the
    ''' rest on building, entrench units while collecting new fieldwork points in worklefi, then
    ''' store those points with diminishing returns. Repairs come first, so they reduce what is left
    ''' for building. onlyauto=True skips the entrench gain but keeps the terrain floor and ceiling
    ''' clamps.
    ''' </summary>
    Public Sub DoEntrench(ByVal regnr As Integer, Optional ByVal onlyauto As Boolean = False)
        If game.Data.UnitCounter < 0 Then Exit Sub
        Dim fworkptvar As Integer = -1
        ' fworkptvar stays -1 unless the fieldwork rule is on and the round is past 0. Every
        ' fieldwork round checks it.
        If game.Data.RuleVar(721) > 0 And game.Data.Round > 0 Then fworkptvar = game.Data.FindLibVar("FieldWorkPoints", "")
        Dim hx, hy, htlp, synr, typr, hexop, hexopmax, stage As Integer
        Dim uc As Integer
        Dim bonus, ep, rtp As Integer
        Dim hxx, hxy, largestneed, bestlt As Integer
        ' Per-hex sum of fieldwork points earned this call, sized to map 0. It starts at zero and
        ' is only filled in round 3.
        Dim worklefi(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        '1st round - Add fieldwork points
        If game.Data.RuleVar(721) > 0 And fworkptvar > -1 And game.Data.Round > 1 Then
            Dim hxp, hyp, hlp As Integer
            Dim tlpp, newstrucpower, ltype As Integer
            For hxp = 0 To game.Data.MapObj(0).MapWidth
                For hyp = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(hxp, hyp).UnitCounter > -1 Then
                        hlp = game.Data.MapObj(0).HexObj(hxp, hyp).UnitList(0)
                        ' Only hexes whose first listed unit belongs to the side whose turn it is
                        ' (game.Data.Turn, not regnr) spend points.
                        If game.Data.UnitObj(hlp).Regime = game.Data.Turn Then
                            tlpp = game.Data.MapObj(0).HexObj(hxp, hyp).GetHexLibVarValue(fworkptvar)
                            If tlpp > 0 Then
                                ltype = -1
                                Dim ourlocid As Integer = -1
                                If game.Data.MapObj(0).HexObj(hxp, hyp).Location3 > -1 Then
                                    ltype = game.Data.LocObj(game.Data.MapObj(0).HexObj(hxp, hyp).Location3).Type
                                    ourlocid = game.Data.MapObj(0).HexObj(hxp, hyp).Location3
                                End If
                                If ltype > -1 Then
                                    If game.Data.LocObj(ourlocid).StructuralPts < game.Data.LocTypeObj(ltype).StructuralPts Then
                                        ' Repair costs 5 points per structural point, capped at
                                        ' what is missing. For example, with 23 points and 3
                                        ' missing, 4 are affordable and capped to 3, leaving 23 -
                                        ' 15 = 8 points.
                                        newstrucpower = CInt(Floor(tlpp / 5))
                                        Dim powerneeded As Integer = game.Data.LocTypeObj(ltype).StructuralPts - game.Data.LocObj(ourlocid).StructuralPts
                                        If newstrucpower > powerneeded Then newstrucpower = powerneeded
                                        game.Data.LocObj(ourlocid).StructuralPts += newstrucpower
                                        tlpp -= (newstrucpower * 5)
                                        game.Data.MapObj(0).HexObj(hxp, hyp).SetHexLibVarValue(fworkptvar, tlpp)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If
        '2nd round - Build Best Fieldwork
        If game.Data.RuleVar(721) > 0 And fworkptvar > -1 And game.Data.Round > 1 Then
            Dim hxp, hyp, hlp As Integer
            Dim tlpp, ltype As Integer
            For hxp = 0 To game.Data.MapObj(0).MapWidth
                For hyp = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(hxp, hyp).UnitCounter > -1 Then
                        hlp = game.Data.MapObj(0).HexObj(hxp, hyp).UnitList(0)
                        If game.Data.UnitObj(hlp).Regime = game.Data.Turn Then
                            tlpp = game.Data.MapObj(0).HexObj(hxp, hyp).GetHexLibVarValue(fworkptvar)
                            If tlpp > 0 Then
                                ltype = -1
                                If game.Data.MapObj(0).HexObj(hxp, hyp).Location3 > -1 Then
                                    ltype = game.Data.LocObj(game.Data.MapObj(0).HexObj(hxp, hyp).Location3).Type
                                End If
                                largestneed = -1
                                bestlt = -1
                                ' Picks the buildable location type (fwCost above 0) with the
                                ' largest StructuralPts whose prerequisite fits the hex. 9999
                                ' means an empty hex; otherwise the prerequisite must equal the
                                ' current location type's PictureLT. On a tie the first type wins
                                ' because the comparison is strict.
                                For hxx = 0 To game.Data.LocTypeCounter
                                    If game.Data.LocTypeObj(hxx).fwCost > 0 Then
                                        hxy = 0
                                        If game.Data.LocTypeObj(hxx).fwPreReq = 9999 And ltype = -1 Then hxy = 1
                                        If ltype > -1 Then
                                            If game.Data.LocTypeObj(hxx).fwPreReq = game.Data.LocTypeObj(ltype).PictureLT Then hxy = 1
                                        End If
                                        If hxy = 1 Then
                                            If game.Data.LocTypeObj(hxx).StructuralPts > largestneed Then
                                                largestneed = game.Data.LocTypeObj(hxx).StructuralPts
                                                bestlt = hxx
                                            End If
                                        End If
                                    End If
                                Next
                                If bestlt > -1 Then 'found something to build
                                    ' At most one build per hex per call. Without enough points,
                                    ' nothing is spent and the points carry over.
                                    If tlpp >= game.Data.LocTypeObj(bestlt).fwCost Then 'can build it
                                        tlpp -= game.Data.LocTypeObj(bestlt).fwCost
                                        game.Data.MapObj(0).HexObj(hxp, hyp).SetHexLibVarValue(fworkptvar, tlpp)
                                        If game.Data.MapObj(0).HexObj(hxp, hyp).Location3 > -1 Then
                                            Dim idtomod As Integer = game.Data.MapObj(0).HexObj(hxp, hyp).Location3
                                            ' An existing object location is converted in place to
                                            ' the new type at full structural points, with this
                                            ' regime's people.
                                            game.Data.LocObj(idtomod).Type = bestlt
                                            game.Data.LocObj(idtomod).StructuralPts = game.Data.LocTypeObj(bestlt).StructuralPts
                                            game.Data.LocObj(idtomod).People = game.Data.RegimeObj(regnr).People
                                        Else
                                            ' The new location's index is taken as LocCounter, so
                                            ' this relies on AddLoc appending the location at the
                                            ' end of the list.
                                            game.Data.AddLoc(hxp, hyp, 0)
                                            Dim idtomod As Integer = game.Data.LocCounter
                                            game.Data.MapObj(0).HexObj(hxp, hyp).Location3 = idtomod
                                            game.Data.LocObj(idtomod).Type = bestlt
                                            game.Data.LocObj(idtomod).StructuralPts = game.Data.LocTypeObj(bestlt).StructuralPts
                                            game.Data.LocObj(idtomod).People = game.Data.RegimeObj(regnr).People
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If
        '3rd round - Entrench
        For uc = 0 To game.Data.UnitCounter
            ' Only this regime's units that are placed on a map and have no PreDef value take
            ' part.
            If game.Data.UnitObj(uc).Regime <> regnr Then Continue For
            If game.Data.UnitObj(uc).X <= -1 Then Continue For
            If game.Data.UnitObj(uc).PreDef > -1 Then Continue For
            If game.Data.UnitObj(uc).SFCount > -1 Then
                For stage = 0 To game.Data.UnitObj(uc).SFCount
                    hexop = game.Data.UnitObj(uc).SFList(stage)
                    rtp = game.Data.SFObj(hexop).Ap
                    typr = game.Data.SFObj(hexop).Type
                    synr = game.Data.SFTypeObj(typr).UnitGroup
                    ' Subformations of a type whose Theater is not 0, or units in a sea hex, are
                    ' skipped. Their entrenchment is left as it was.
                    If game.Data.SFTypeObj(typr).Theater <> 0 Then Continue For
                    htlp = game.Data.MapObj(game.Data.UnitObj(uc).Map).HexObj(game.Data.UnitObj(uc).X, game.Data.UnitObj(uc).Y).LandscapeType
                    hexopmax = game.Data.MapObj(game.Data.UnitObj(uc).Map).HexObj(game.Data.UnitObj(uc).X, game.Data.UnitObj(uc).Y).Location 'location2
                    Dim hexopmax3 As Integer = game.Data.MapObj(game.Data.UnitObj(uc).Map).HexObj(game.Data.UnitObj(uc).X, game.Data.UnitObj(uc).Y).Location3 'Object location
                    If game.Data.LandscapeTypeObj(htlp).IsSea Then Continue For
                    ep = CInt(Int(game.Data.SFTypeObj(typr).EntrenchPower))
                    ' For Product 6 types with EP at or below 0, the hex's data1 value can raise
                    ' ep. The gap is scaled by the x/y ratio when that ratio is below 1. For
                    ' example, ep=10, data1=30 and x/y=50/100 give a gap of 20, halved to 10, so
                    ' ep=20. With a ratio of 1 or more, ep becomes data1.
                    If game.Data.Product = 6 And game.Data.SFTypeObj(typr).EP <= 0 Then
                        Dim hexpowerland As Coordinate = game.HandyFunctionsObj.EPandPowerInHex(game.Data.UnitObj(uc).X, game.Data.UnitObj(uc).Y, -1)
                        If hexpowerland.x > 0 And hexpowerland.y > 0 Then
                            Dim epla As Single = CSng(hexpowerland.x / hexpowerland.y)
                            Dim forent As Integer = hexpowerland.data1 - ep
                            If forent > 0 Then
                                If epla < 1 Then forent = CInt(forent * epla)
                                ep += forent
                            End If
                        End If
                    End If
                    If game.Data.RuleVar(494) > 0 Then
                        Dim localu As Integer
                        localu = game.Data.FindLibVar("Snow", "")
                        Dim locallt As Integer = game.Data.MapObj(0).HexObj(game.Data.UnitObj(uc).X, game.Data.UnitObj(uc).Y).GetHexLibVarValue(localu)
                        ' On a hex whose Snow value is above 0, ep is scaled by RuleVar(494)
                        ' percent; for example, 50 turns 20 into 10.
                        If locallt > 0 Then ep = CInt(ep * game.Data.RuleVar(494) / 100)
                    End If
                    If onlyauto Then ep = 0
                    game.Data.SFObj(hexop).CurrentEntrench += ep
                    ' The floor is the landscape's DefBonus for the unit group, plus the DefBonus
                    ' of the PictureLT landscapes of the hex's Location and Location3 when
                    ' present. Entrenchment is raised to at least this sum.
                    bonus = CInt(game.Data.LandscapeTypeObj(htlp).DefBonus(synr))
                    If hexopmax > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(hexopmax).Type).PictureLT > -1 Then
                            bonus = CInt(bonus + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(hexopmax).Type).PictureLT).DefBonus(synr))
                        End If
                    End If
                    If hexopmax3 > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(hexopmax3).Type).PictureLT > -1 Then
                            bonus = CInt(bonus + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(hexopmax3).Type).PictureLT).DefBonus(synr))
                        End If
                    End If
                    If bonus > game.Data.SFObj(hexop).CurrentEntrench Then
                        game.Data.SFObj(hexop).CurrentEntrench = bonus
                    End If
                    ' The ceiling is the same sum using DefBonusMax. Because it is applied after
                    ' the floor, a ceiling below the floor wins. The result is then capped at
                    ' 9999.
                    bonus = CInt(game.Data.LandscapeTypeObj(htlp).DefBonusMax(synr))
                    If hexopmax > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(hexopmax).Type).PictureLT > -1 Then
                            bonus = CInt(bonus + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(hexopmax).Type).PictureLT).DefBonusMax(synr))
                        End If
                    End If
                    If hexopmax3 > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(hexopmax3).Type).PictureLT > -1 Then
                            bonus = CInt(bonus + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(hexopmax3).Type).PictureLT).DefBonusMax(synr))
                        End If
                    End If
                    If bonus < game.Data.SFObj(hexop).CurrentEntrench Then
                        game.Data.SFObj(hexop).CurrentEntrench = bonus
                    End If
                    If game.Data.SFObj(hexop).CurrentEntrench > 9999 Then
                        game.Data.SFObj(hexop).CurrentEntrench = 9999
                    End If

                    If game.Data.RuleVar(721) > 0 And fworkptvar > -1 And game.Data.Round > 1 Then
                        ' Only if EP rating for the unit-type is 0 ( EP managed by fieldwork system )
                        If Not game.Data.UnitObj(uc).DidMove And Not game.Data.UnitObj(uc).DidAttack And game.Data.SFTypeObj(typr).EP < 1 Then
                            ' Points are floor(EntrenchPower / RuleVar(721)) per item, times Qty,
                            ' then scaled by readiness. For example, 40/4 = 10, times Qty 5 = 50,
                            ' at Rdn 80 gives 40.
                            ep = CInt(Floor(game.Data.SFTypeObj(typr).EntrenchPower / game.Data.RuleVar(721))) * game.Data.SFObj(hexop).Qty
                            ep = CInt(ep * game.Data.SFObj(hexop).Rdn / 100)
                            hxy = game.Data.MapObj(0).HexObj(game.Data.UnitObj(uc).X, game.Data.UnitObj(uc).Y).LandscapeType
                            ' Landscapes with fwBlocked at 1 or more collect no fieldwork points.
                            ' hxy is reused here as a landscape index.
                            If game.Data.LandscapeTypeObj(hxy).fwBlocked < 1 Then
                                If ep > 0 Then
                                    worklefi(game.Data.UnitObj(uc).X, game.Data.UnitObj(uc).Y) += ep
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' For Product 6 and above, every subformation's entrenchment after this turn's changes
            ' is saved as initialEntrench, including subformations skipped above.
            If game.Data.Product >= 6 Then
                For stage = 0 To game.Data.UnitObj(uc).SFCount
                    game.Data.SFObj(game.Data.UnitObj(uc).SFList(stage)).initialEntrench = game.Data.SFObj(game.Data.UnitObj(uc).SFList(stage)).CurrentEntrench
                Next stage
            End If
        Next
        '4th round - Move access fieldwork points to the actual field work point variables.
        If game.Data.RuleVar(721) > 0 And fworkptvar > -1 Then
            For hx = 0 To game.Data.MapObj(0).MapWidth
                For hy = 0 To game.Data.MapObj(0).MapHeight
                    If worklefi(hx, hy) > 0 Then
                        Dim tlpp As Integer
                        Dim hlp As Integer
                        hlp = worklefi(hx, hy)
                        If hlp > 0 Then
                            ' Each step compresses only the excess above its threshold, and later
                            ' steps see the already-reduced value. For example, 1200 becomes 500 +
                            ' 700^0.85 ≈ 762, and 3000 becomes about 1273 and then 1000 + 273^0.75
                            ' ≈ 1067. The result is added to the hex's stored points, which have
                            ' no upper cap here.
                            If hlp > 500 Then hlp = CInt(500 + Pow((hlp - 500), 0.85))
                            If hlp > 1000 Then hlp = CInt(1000 + Pow((hlp - 1000), 0.75))
                            If hlp > 1500 Then hlp = CInt(1500 + Pow((hlp - 1500), 0.65))
                            If hlp > 2000 Then hlp = 2000
                            tlpp = game.Data.MapObj(0).HexObj(hx, hy).GetHexLibVarValue(fworkptvar)
                            tlpp += hlp
                            game.Data.MapObj(0).HexObj(hx, hy).SetHexLibVarValue(fworkptvar, tlpp)
                        End If
                    End If
                Next
            Next
        End If


    End Sub

    ''' <summary>
    ''' Recovers morale toward a target for each of the regime's own non-PreDef units, or, when a
    ''' supply roll fails, drains it toward a floor instead. The roll is made once per unit and
    ''' applies to all its subformations.
    ''' </summary>
    Public Sub DoMorale(ByVal regnr As Integer)
        Dim tp, i, hltp, synr, udsref, hexop, tlpp, staffpoints, utaff, moraletr, sgp, so, so2 As Integer
        Dim rgp As Integer = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup
        If game.Data.UnitCounter < 0 Then Exit Sub
        For tp = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tp).Regime = regnr And game.Data.UnitObj(tp).PreDef <= -1 Then
                Dim overridepdef As Boolean = False
                If game.Data.Product >= 6 Then
                    If game.Data.RuleVar(469) > 0 Then
                        ' Random.Next(0, 100) gives 0 to 99, so only a negative supply modifier
                        ' can trigger the drain. For example, -30 gives 70, and rolls of 71 to 99
                        ' trigger it: 29 chances in 100.
                        If 100 + game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(tp, False) < DrawMod.RandyNumber.Next(0, 100) Then
                            overridepdef = True
                        End If
                    End If
                End If
                If game.Data.UnitObj(tp).SFCount > -1 Then
                    For synr = 0 To game.Data.UnitObj(tp).SFCount
                        hexop = game.Data.UnitObj(tp).SFList(synr)
                        utaff = game.Data.SFObj(hexop).Ap
                        hltp = game.Data.SFObj(hexop).Mor
                        udsref = game.Data.SFObj(hexop).Type
                        sgp = game.Data.SFObj(hexop).People
                        ' The target morale is the subformation people's BaseMorale toward the
                        ' regime's people group, scaled by the regime's BaseMorale percent. For
                        ' example, 80 at 90% gives 72.
                        so = game.Data.PeopleObj(sgp).BaseMorale(rgp)
                        so = CInt(so * (game.Data.RegimeObj(regnr).BaseMorale / 100))
                        If Not overridepdef Then
                            If hltp < so Then
                                ' Recovery starts at RuleVar(65) times the target. An HQ uses
                                ' itself as the HQ; other units use their HQ, and with none (-1)
                                ' no staff bonus applies.
                                moraletr = CInt(game.Data.RuleVar(65) * so)
                                If game.Data.UnitObj(tp).IsHQ Then
                                    tlpp = tp
                                Else
                                    tlpp = game.Data.UnitObj(tp).HQ
                                End If
                                If tlpp > -1 Then
                                    staffpoints = game.HandyFunctionsObj.GetStaffPercent(tlpp, True, 0, 0)
                                    If staffpoints > 100 Then staffpoints = 100
                                    so2 = game.HandyFunctionsObj.GetStaffPercent(tlpp, False, 0, 0)
                                    If so2 > 100 Then so2 = 100
                                    ' Both staff percentages are capped at 100 before use. The
                                    ' multiplier is 1 plus a RuleVar(141) term and a staff morale
                                    ' term, each weighted by the HQ power percent.
                                    moraletr = CInt(moraletr * (1 + game.Data.RuleVar(141) * (so2 / 100) * (game.HandyFunctionsObj.Gethqpow(tp, False) / 100) _
                                     + (game.HandyFunctionsObj.GetStaffMoraleMod(tlpp) * (staffpoints / 100) * (game.HandyFunctionsObj.Gethqpow(tp, False) / 100))))
                                End If
                                ' Readiness scales the gain, which is truncated toward zero.
                                ' Morale never rises above the target.
                                moraletr = CInt(Int(moraletr * (game.Data.SFObj(hexop).Rdn / 100)))
                                game.Data.SFObj(hexop).Mor += moraletr
                                If game.Data.SFObj(hexop).Mor > so Then game.Data.SFObj(hexop).Mor = so
                            End If
                        Else
                            ' Drain branch: the floor is the target divided by 5, rounded by CInt.
                            ' For example, a target of 72 gives 14.
                            sgp = CInt(so / 5)
                            If hltp > sgp Then
                                so2 = CInt(game.Data.RuleVar(469))
                                ' The drain is RuleVar(469) reduced by the experience percent. For
                                ' example, 20 at Xp 50 drains 10, taking 40 to 30. Morale at or
                                ' below the floor, or a drain of 0 or less, leaves it unchanged.
                                so2 -= CInt(so2 * game.Data.SFObj(hexop).Xp / 100)
                                If so2 > 0 Then
                                    hltp -= so2
                                    If hltp < sgp Then
                                        hltp = sgp
                                    End If
                                    game.Data.SFObj(hexop).Mor = hltp
                                End If
                            End If
                        End If
                        moraletr = 0
                    Next
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds experience to each subformation of the regime's non-PreDef units. The gain is larger
    ''' the further the subformation is below RuleVar(63), and is capped at RuleVar(81). It then
    ''' clears UnitIsGiven on the current turn's units.
    ''' </summary>
    Public Sub DoTraining(ByVal regnr As Integer)
        Dim tp, i, hltp, synr, udsref, hexop, tlpp, staffpoints, so, sgp, rgp, so2, utaff As Integer
        rgp = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup
        If game.Data.UnitCounter < 0 Then Exit Sub
        For tp = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tp).Regime = regnr And game.Data.UnitObj(tp).PreDef <= -1 Then
                If game.Data.UnitObj(tp).SFCount > -1 Then
                    For synr = 0 To game.Data.UnitObj(tp).SFCount
                        hexop = game.Data.UnitObj(tp).SFList(synr)
                        hltp = game.Data.SFObj(hexop).Ap
                        i = game.Data.SFObj(hexop).Mor
                        udsref = game.Data.SFObj(hexop).Type
                        sgp = game.Data.SFObj(hexop).People
                        so = game.Data.SFObj(hexop).Xp
                        so2 = game.Data.SFTypeObj(udsref).UnitGroup
                        utaff = 0
                        If game.Data.UnitObj(tp).IsHQ Then
                            tlpp = tp
                        Else
                            tlpp = game.Data.UnitObj(tp).HQ
                        End If
                        ' The gain is tiered: below half of RuleVar(63) the full RuleVar(64)
                        ' (truncated), below three quarters half of it, below RuleVar(63) a
                        ' quarter. At or above RuleVar(63) the gain is 0.
                        If so < game.Data.RuleVar(63) * 0.5 Then
                            utaff = CInt(utaff + Int(game.Data.RuleVar(64)))
                        ElseIf so < game.Data.RuleVar(63) * 0.75 Then
                            utaff = CInt(utaff + Int(game.Data.RuleVar(64) / 2))
                            ' When the truncated share is 0, Rnd() gives a fractional chance of 1
                            ' point instead. For example, RuleVar(64)=1 gives a 50% chance in the
                            ' middle tier.
                            If utaff = 0 Then
                                If Rnd() < game.Data.RuleVar(64) / 2 Then
                                    utaff = 1
                                End If
                            End If
                        ElseIf so < game.Data.RuleVar(63) Then
                            utaff = CInt(utaff + Int(game.Data.RuleVar(64) / 4))
                            If utaff = 0 Then
                                If Rnd() < game.Data.RuleVar(64) / 4 Then
                                    utaff = 1
                                End If
                            End If
                        End If

                        If tlpp > -1 Then
                            staffpoints = game.HandyFunctionsObj.GetStaffPercent(tlpp, True, 0, 0)
                            If staffpoints > 100 Then staffpoints = 100
                            ' An HQ (the unit itself if it is one, otherwise its HQ) multiplies
                            ' the gain by 1 + staff% x HQ power%. For example, 4 with 100 staff
                            ' and 50 power becomes 6.
                            utaff = CInt(utaff * (1 + staffpoints / 100 * (game.HandyFunctionsObj.Gethqpow(tp, False) / 100)))
                        End If
                        game.Data.SFObj(hexop).Xp += utaff
                        If game.Data.SFObj(hexop).Xp > game.Data.RuleVar(81) Then game.Data.SFObj(hexop).Xp = CInt(game.Data.RuleVar(81))
                    Next
                End If
            End If
        Next
        ' This loop is driven by game.Data.Turn rather than regnr, and only units with PreDef
        ' exactly -1 are reset.
        For tp = 0 To game.Data.UnitCounter
            If game.Data.Turn <> game.Data.UnitObj(tp).Regime Then Continue For
            If game.Data.UnitObj(tp).PreDef <> -1 Then Continue For
            If Not game.Data.UnitObj(tp).UnitIsGiven Then Continue For

            game.Data.UnitObj(tp).UnitIsGiven = False
        Next
    End Sub

    ''' <summary>
    ''' Resets the per-turn action flags and combat and movement counters of units whose regime
    ''' maps, through GetRegime, to the side whose turn it is. DoEntrench reads DidMove and
    ''' DidAttack, so calling this first would let every unit earn fieldwork points.
    ''' </summary>
    Public Sub ClearTempUnitVariables()
        Dim uwc As Integer
        For uwc = 0 To game.Data.UnitCounter
            If game.HandyFunctionsObj.GetRegime(game.Data.UnitObj(uwc).Regime) <> game.Data.Turn Then Continue For
            game.Data.UnitObj(uwc).DidAttack = False
            game.Data.UnitObj(uwc).DidHQ = False
            game.Data.UnitObj(uwc).DidMove = False
            game.Data.UnitObj(uwc).defensiveCombat = 0
            game.Data.UnitObj(uwc).offensiveCombat = 0
            game.Data.UnitObj(uwc).MoveAPSpent = 0
        Next
    End Sub

End Class
