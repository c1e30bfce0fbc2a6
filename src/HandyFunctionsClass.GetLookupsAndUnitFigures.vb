''' <summary>
''' The members of HandyFunctionsClass whose names start with G: lookups of objects by their id,
''' unit strength, staff, HQ, stack, range and move figures, and a few name helpers. The fields
''' and the other members are in HandyFunctionsClass.vb.
''' </summary>
''' <remarks>
''' Lookups by id return the slot of the object, or -1 when there is none. A subformation's move
''' type is its own MoveType, or its type's MoveType when its own is -1. SFTypeClass.Theater is 0
''' for land, 1 for navy and 2 for air.
''' </remarks>
Partial Public Class HandyFunctionsClass

#Region "Lookups by id"

    Public Function GetStringListByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.StringListCounter
            If game.Data.StringListObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetHistoricalUnitByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetRegimeByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).id = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetSFTypeByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).Id = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetLocationByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.LocCounter
            If game.Data.LocObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetAreaByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The slot in the reinforcement type tables (ReinfName, ReinfRatio ...) whose ReinfId is id.
    ''' </summary>
    Public Function GetReinfTypeByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.ReinfCounter
            If game.Data.ReinfId(i) = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetUnitByAIid(ByVal aiid As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).AIid = aiid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The unit in play (PreDef -1) of historical unit his: with subPart above -1 the one holding
    ''' that sub part, otherwise its HQ unit when it has one, else its first unit.
    ''' </summary>
    Public Function GetUnitByHistorical(ByVal his As Integer, Optional ByVal subPart As Integer = -1) As Integer
        Dim i, first As Integer
        If his < 0 Then Return -1
        first = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical = his And game.Data.UnitObj(i).PreDef = -1 Then
                If subPart > -1 Then
                    If game.Data.UnitObj(i).HistoricalSubPart = subPart Then Return i
                Else
                    If game.Data.UnitObj(i).IsHQ Then Return i
                    If first = -1 Then first = i
                End If
            End If
        Next
        Return first
    End Function

    ''' <summary>
    ''' The template unit (off the map) that carries PreDef number nr, as stored in the SubParts of
    ''' historical units.
    ''' </summary>
    Public Function GetPreDef(ByVal nr As Integer) As Integer
        Dim i As Integer
        If nr < 0 Then Return -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = nr Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' One above the highest PreDef number in use by a unit or named in a historical unit's
    ''' SubParts.
    ''' </summary>
    Public Function GetNextPreDefNr() As Integer
        Dim i, j, nr As Integer
        nr = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef >= nr Then nr = game.Data.UnitObj(i).PreDef + 1
        Next
        For i = 0 To game.Data.HistoricalUnitCounter
            If Not IsNothing(game.Data.HistoricalUnitObj(i).SubParts) Then
                For j = 0 To UBound(game.Data.HistoricalUnitObj(i).SubParts)
                    If game.Data.HistoricalUnitObj(i).SubParts(j) >= nr Then nr = game.Data.HistoricalUnitObj(i).SubParts(j) + 1
                Next
            End If
        Next
        Return nr
    End Function

    ''' <summary>
    ''' The model historical unit a regime uses as template for new battlegroups, or -1.
    ''' </summary>
    Public Function GetBattlegroupTemplate(ByVal regnr As Integer) As Integer
        Dim i As Integer
        If regnr < 0 Then Return -1
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).Model = True And game.Data.HistoricalUnitObj(i).BattleGroup > 0 And game.Data.HistoricalUnitObj(i).TempRegime = regnr Then Return i
        Next
        Return -1
    End Function

#End Region

#Region "Regimes"

    ''' <summary>
    ''' The regime that stands for nr in every side comparison: its UberRegime when it has one.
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
    ''' The number of regimes played by a person (not AI and not asleep).
    ''' </summary>
    Public Function GetHumanPlayers() As Integer
        Dim i, count As Integer
        count = 0
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).AI = False And game.Data.RegimeObj(i).Sleep = False Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' The regime of the person at this machine: the first regime not played by the AI and not
    ''' asleep, or -1 when every regime is AI.
    ''' </summary>
    Public Function GetLocalRegime() As Integer
        Dim i As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).AI = False And game.Data.RegimeObj(i).Sleep = False Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The victory points of all hexes held by regime reg or by a regime whose UberRegime it is.
    ''' </summary>
    Public Function GetRegimeVP(ByVal reg As Integer) As Integer
        Dim m, x, y, owner, vp As Integer
        vp = 0
        If reg < 0 Then Return 0
        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    owner = game.Data.MapObj(m).HexObj(x, y).Regime
                    If owner > -1 Then
                        If owner = reg Or game.Data.RegimeObj(owner).UberRegime = reg Then
                            vp += game.Data.MapObj(m).HexObj(x, y).VP
                        End If
                    End If
                Next
            Next
        Next
        Return vp
    End Function

    ''' <summary>
    ''' The number of replay steps in the regime's history. Records that share a StepNr form one
    ''' step, as HistoryWindowClass.Forward plays them.
    ''' </summary>
    Public Function GetRegimeHistoryTotSteps(ByVal reg As Integer) As Integer
        Dim r, steps, laststep As Integer
        steps = 0
        If reg < 0 Then Return 0
        laststep = -1
        For r = 0 To game.Data.RegimeObj(reg).HistoryStepCounter
            If r = 0 Or game.Data.RegimeObj(reg).HistoryStep(r).StepNr <> laststep Then
                steps += 1
                laststep = game.Data.RegimeObj(reg).HistoryStep(r).StepNr
            End If
        Next
        Return steps
    End Function

#End Region

#Region "Names"

    Public Function GetRomanNumerical(ByVal nr As Integer) As String
        Dim s As String
        Dim i As Integer
        Dim values() As Integer = {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
        Dim letters() As String = {"M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I"}
        s = ""
        If nr < 1 Then Return ""
        For i = 0 To 12
            Do While nr >= values(i)
                s = s & letters(i)
                nr = nr - values(i)
            Loop
        Next
        Return s
    End Function

    ''' <summary>
    ''' 1 gives "A", 2 "B" ... 26 "Z". Further on, letters are doubled ("AA", "AB" ...).
    ''' </summary>
    Public Function GetAlphabetLetter(ByVal nr As Integer) As String
        If nr < 1 Then Return ""
        If nr <= 26 Then Return Chr(64 + nr)
        Return GetAlphabetLetter(Int((nr - 1) / 26)) & Chr(65 + ((nr - 1) Mod 26))
    End Function

    Public Function GetMonth(ByVal nr As Integer) As String
        Select Case nr
            Case 1 : Return "January"
            Case 2 : Return "February"
            Case 3 : Return "March"
            Case 4 : Return "April"
            Case 5 : Return "May"
            Case 6 : Return "June"
            Case 7 : Return "July"
            Case 8 : Return "August"
            Case 9 : Return "September"
            Case 10 : Return "October"
            Case 11 : Return "November"
            Case 12 : Return "December"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The name of the hex: the name of its location, or else the hex's own name. Empty when it
    ''' has neither. WithCoordinates adds " (x,y)".
    ''' </summary>
    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal WithCoordinates As Boolean = False) As String
        Dim s As String
        Dim loc As Integer
        s = ""
        If map < 0 Or map > game.Data.MapCounter Then Return ""
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Return ""
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        If loc > -1 Then s = game.Data.LocObj(loc).Name
        If Len(Trim(s)) = 0 Then s = game.Data.MapObj(map).HexObj(x, y).Name
        If IsNothing(s) Then s = ""
        If WithCoordinates Then s = s & " (" & Trim(Str(x)) & "," & Trim(Str(y)) & ")"
        Return s
    End Function

#End Region

#Region "Power"

    ''' <summary>
    ''' Power points of a unit: Qty * PowerPts summed over its subformations. NoAir leaves out air
    ''' subformations and IncludeNavy False leaves out naval ones.
    ''' </summary>
    Public Function GetPowerPtsAbsolute(ByVal unr As Integer, Optional ByVal NoAir As Boolean = False, Optional ByVal IncludeNavy As Boolean = True) As Integer
        Dim i, sf, tp, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If Not (NoAir And game.Data.SFTypeObj(tp).Theater = 2) And Not (IncludeNavy = False And game.Data.SFTypeObj(tp).Theater = 1) Then
                pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
            End If
        Next
        Return pts
    End Function

    Public Function GetPowerPtsAbsoluteForAirOnly(ByVal unr As Integer) As Integer
        Dim i, sf, tp, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 2 Then pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Land power points (Theater 0) of every unit in play of regime regnr.
    ''' </summary>
    Public Function GetPowerPtsAbsoluteLandForRegime(ByVal regnr As Integer) As Integer
        Dim u, i, sf, tp, pts As Integer
        pts = 0
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).PreDef = -1 Then
                For i = 0 To game.Data.UnitObj(u).SFCount
                    sf = game.Data.UnitObj(u).SFList(i)
                    tp = game.Data.SFObj(sf).Type
                    If game.Data.SFTypeObj(tp).Theater = 0 Then pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
                Next
            End If
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Power points of the unit plus those of every unit in play below it in the chain of
    ''' command, with the same flags as GetPowerPtsAbsolute.
    ''' </summary>
    Public Function GetPowerPtsAbsoluteForWholeChainOfCommand(ByVal unr As Integer, Optional ByVal NoAir As Boolean = False, Optional ByVal IncludeNavy As Boolean = True) As Integer
        Dim u, pts As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        pts = GetPowerPtsAbsolute(unr, NoAir, IncludeNavy)
        For u = 0 To game.Data.UnitCounter
            If u <> unr And game.Data.UnitObj(u).PreDef = -1 Then
                If IsUnitInHQChain(u, unr) Then pts += GetPowerPtsAbsolute(u, NoAir, IncludeNavy)
            End If
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Land power points of the units in play directly under HQ hq: the power its staff must
    ''' cover.
    ''' </summary>
    Public Function GetGroupPowerPoints(ByVal hq As Integer) As Integer
        Dim u, pts As Integer
        pts = 0
        If hq < 0 Then Return 0
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).HQ = hq And u <> hq And game.Data.UnitObj(u).PreDef = -1 Then
                pts += GetPowerPtsAbsolute(u, True, False)
            End If
        Next
        Return pts
    End Function

    ''' <summary>
    ''' The power the unit is measured against for its integrity: with rule 884 at 1 the ideal
    ''' size of its historical unit, otherwise the power it had when it was made.
    ''' </summary>
    Public Function GetStartPower(ByVal unr As Integer) As Integer
        Dim his As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        his = game.Data.UnitObj(unr).Historical
        If game.Data.RuleVar(884) = 1 And his > -1 Then
            If game.Data.HistoricalUnitObj(his).StartSize > 0 Then Return game.Data.HistoricalUnitObj(his).StartSize
        End If
        Return game.Data.UnitObj(unr).StartPower
    End Function

    ''' <summary>
    ''' The share of its start power, in percent, down to which the unit holds: the Defend%
    ''' standing order, which SODefendPercent stores inverted.
    ''' </summary>
    Public Function GetBreakPercent(ByVal unr As Integer) As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        Return Math.Max(0, Math.Min(100, game.Data.UnitObj(unr).SODefendPercent))
    End Function

    ''' <summary>
    ''' The power shown for a unit to regime regnr: its power points (GetPowerPtsAbsolute with
    ''' NoAir and IncludeNavy), each subformation counted at its readiness with WithRdn.
    ''' WithPassengers adds the units it carries. When regnr sees the enemy unit only partly
    ''' (reconMargin above -1 and no FullRecon) the figure is blurred by up to 50%, less the more
    ''' recon points are above the hide points; the blur stays the same for the unit, viewer and
    ''' round.
    ''' </summary>
    Public Function GetPower(ByVal unr As Integer, ByVal regnr As Integer, Optional ByVal WithRdn As Boolean = False, Optional ByVal NoAir As Boolean = False, Optional ByVal IncludeNavy As Boolean = True, Optional ByVal reconMargin As Integer = -1, Optional ByVal FullRecon As Boolean = False, Optional ByVal WithPassengers As Boolean = False) As Integer
        Dim i, sf, tp, p, spread, seed As Integer
        Dim pts As Single
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If Not (NoAir And game.Data.SFTypeObj(tp).Theater = 2) And Not (IncludeNavy = False And game.Data.SFTypeObj(tp).Theater = 1) Then
                If WithRdn Then
                    pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts * (game.Data.SFObj(sf).Rdn / 100)
                Else
                    pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
                End If
            End If
        Next
        If WithPassengers Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                p = game.Data.UnitObj(unr).PassengerList(i)
                If p > -1 And p <> unr Then pts += GetPower(p, regnr, WithRdn, NoAir, IncludeNavy, -1, True, False)
            Next
        End If
        If reconMargin > -1 And FullRecon = False And regnr <> game.Data.UnitObj(unr).Regime And game.Data.FOWOn Then
            spread = 50
            If game.Data.RuleVar(56) > game.Data.RuleVar(55) Then
                spread = CInt(50 - 50 * (reconMargin - game.Data.RuleVar(55)) / (game.Data.RuleVar(56) - game.Data.RuleVar(55)))
            End If
            If spread > 50 Then spread = 50
            If spread > 0 Then
                seed = CInt((CLng(unr) * 7919 + CLng(regnr + 1) * 104729 + CLng(Math.Abs(game.Data.Round)) * 1299709) Mod (2 * spread + 1))
                pts = pts * (100 + seed - spread) / 100
            End If
        End If
        Return CInt(pts)
    End Function

    ''' <summary>
    ''' A score for comparing troop types in combat: attack (attacking and defending) plus hit
    ''' points (attacked and defending), averaged over the unit groups in use by any type.
    ''' </summary>
    Public Function GetSFTypeCombatValueScore(ByVal sftype As Integer) As Integer
        Dim g, i, lastGroup As Integer
        Dim tot As Single
        If sftype < 0 Or sftype > game.Data.SFTypeCounter Then Return 0
        lastGroup = 0
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).UnitGroup > lastGroup Then lastGroup = game.Data.SFTypeObj(i).UnitGroup
        Next
        If lastGroup > UBound(game.Data.SFTypeObj(sftype).AttackPower) Then lastGroup = UBound(game.Data.SFTypeObj(sftype).AttackPower)
        tot = 0
        For g = 0 To lastGroup
            tot += game.Data.SFTypeObj(sftype).AttackPower(g) + game.Data.SFTypeObj(sftype).AttackPowerDef(g)
            tot += game.Data.SFTypeObj(sftype).HitPoints(g) + game.Data.SFTypeObj(sftype).HitPointsDef(g)
        Next
        Return CInt(tot / (lastGroup + 1))
    End Function

#End Region

#Region "Averages"

    ''' <summary>
    ''' Readiness of the unit's subformations, averaged by quantity.
    ''' </summary>
    Public Function GetAverageRdn(ByVal unr As Integer) As Integer
        Dim i, sf, tot, qty As Integer
        tot = 0
        qty = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tot += game.Data.SFObj(sf).Rdn * game.Data.SFObj(sf).Qty
            qty += game.Data.SFObj(sf).Qty
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

    Public Function GetAverageMor(ByVal unr As Integer) As Integer
        Dim i, sf, tot, qty As Integer
        tot = 0
        qty = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tot += game.Data.SFObj(sf).Mor * game.Data.SFObj(sf).Qty
            qty += game.Data.SFObj(sf).Qty
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

    Public Function GetAverageXp(ByVal unr As Integer) As Integer
        Dim i, sf, tot, qty As Integer
        tot = 0
        qty = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tot += game.Data.SFObj(sf).Xp * game.Data.SFObj(sf).Qty
            qty += game.Data.SFObj(sf).Qty
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

    Public Function GetAverageVigor(ByVal unr As Integer) As Integer
        Dim i, sf, tot, qty As Integer
        tot = 0
        qty = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tot += game.Data.SFObj(sf).Vigor * game.Data.SFObj(sf).Qty
            qty += game.Data.SFObj(sf).Qty
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

    Public Function GetAverageEntrench(ByVal unr As Integer) As Integer
        Dim i, sf, tot, qty As Integer
        tot = 0
        qty = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tot += game.Data.SFObj(sf).CurrentEntrench * game.Data.SFObj(sf).Qty
            qty += game.Data.SFObj(sf).Qty
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

    ''' <summary>
    ''' Entrenchment above the minimum the hex gives for free (GetMinimumEntrench), never below 0.
    ''' With sfnr above -1 only that subformation is measured, otherwise the unit's average by
    ''' quantity.
    ''' </summary>
    Public Function GetAverageEntrenchAboveAuto(ByVal unr As Integer, Optional ByVal sfnr As Integer = -1) As Integer
        Dim i, sf, tot, qty, above As Integer
        tot = 0
        qty = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        If game.Data.UnitObj(unr).X < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If sfnr = -1 Or sf = sfnr Then
                above = game.Data.SFObj(sf).CurrentEntrench - GetMinimumEntrench(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UnitGroup)
                If above < 0 Then above = 0
                tot += above * game.Data.SFObj(sf).Qty
                qty += game.Data.SFObj(sf).Qty
            End If
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

    ''' <summary>
    ''' The average entrenchment the unit will have after its next entrenchment, at its planned hex
    ''' (TempX, TempY) or else where it stands. A unit that stays gains the EntrenchPower of its
    ''' types, or half of it without FullGain; a unit that moves starts at the new hex's minimum.
    ''' The result is kept between the hex's minimum and maximum.
    ''' </summary>
    Public Function GetAverageEntrenchPredict(ByVal unr As Integer, ByVal FullGain As Boolean) As Integer
        Dim i, sf, tp, tot, qty, x, y, map, entr, minE, maxE As Integer
        Dim stays As Boolean
        tot = 0
        qty = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        map = game.Data.UnitObj(unr).Map
        stays = True
        If game.Data.UnitObj(unr).TempX > -1 Then
            If game.Data.UnitObj(unr).TempX <> x Or game.Data.UnitObj(unr).TempY <> y Then stays = False
            x = game.Data.UnitObj(unr).TempX
            y = game.Data.UnitObj(unr).TempY
        End If
        If x < 0 Then Return GetAverageEntrench(unr)
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            minE = GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(tp).UnitGroup)
            maxE = GetMaximumEntrench(x, y, map, game.Data.SFTypeObj(tp).UnitGroup)
            If stays Then
                If FullGain Then
                    entr = game.Data.SFObj(sf).CurrentEntrench + CInt(game.Data.SFTypeObj(tp).EntrenchPower)
                Else
                    entr = game.Data.SFObj(sf).CurrentEntrench + CInt(game.Data.SFTypeObj(tp).EntrenchPower / 2)
                End If
            Else
                entr = minE
            End If
            If entr > maxE Then entr = maxE
            If entr < minE Then entr = minE
            tot += entr * game.Data.SFObj(sf).Qty
            qty += game.Data.SFObj(sf).Qty
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

    ''' <summary>
    ''' Readiness of the air subformations averaged by quantity, 0 without any. CapByAp counts each
    ''' at the lower of its readiness and its action points.
    ''' </summary>
    Public Function GetAverageAirRdn(ByVal unr As Integer, Optional ByVal CapByAp As Boolean = False) As Integer
        Dim i, sf, tot, qty, v As Integer
        tot = 0
        qty = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then
                v = game.Data.SFObj(sf).Rdn
                If CapByAp And game.Data.SFObj(sf).Ap < v Then v = game.Data.SFObj(sf).Ap
                tot += v * game.Data.SFObj(sf).Qty
                qty += game.Data.SFObj(sf).Qty
            End If
        Next
        If qty < 1 Then Return 0
        Return CInt(tot / qty)
    End Function

    ''' <summary>
    ''' The supply part of the unit's average defensive (or, with IsAttack, offensive) modifier,
    ''' as AITheater.GetAverageDefensiveMod2 works it out: 0 with enough supply and fuel, down to
    ''' -100 without. Only used with the Simple Supply Need rules (434) in Product 6 and later.
    ''' </summary>
    Public Function GetAverageDefensiveMod_SupplyOnly(ByVal unr As Integer, Optional ByVal IsAttack As Boolean = False) As Integer
        Dim i, sf, tp As Integer
        Dim weightSupplyPerRound, supply, unitWeightSupplyPerRound, supplyBefore As Integer
        Dim totalFuelSupply, totalSupply, weightFuel, weightOutOfSupplyMod As Integer
        Dim a3, outOfFuelMod, outOfSupplyMod As Single
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        If game.Data.UnitObj(unr).SFCount < 0 Then Return 0
        If game.Data.RuleVar(434) < 1 Or game.Data.Product < 6 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            weightSupplyPerRound = 10
            If IsAttack Then
                weightSupplyPerRound = CInt(weightSupplyPerRound * 1.25)
                unitWeightSupplyPerRound = CInt(game.Data.SFObj(sf).Qty * 100 * game.Data.SFTypeObj(tp).TempAvgCombatMatrixAtt)
                totalSupply += CInt((game.Data.SFTypeObj(tp).SupplyForAttack * 10 / weightSupplyPerRound) * game.Data.SFObj(sf).Qty)
                If game.Data.SFTypeObj(tp).FuelForAttack > 0 Then
                    totalFuelSupply += game.Data.SFTypeObj(tp).FuelForAttack * weightSupplyPerRound * game.Data.SFObj(sf).Qty
                    outOfFuelMod += game.Data.SFTypeObj(tp).OutOfFuelAttack * unitWeightSupplyPerRound
                    weightFuel += unitWeightSupplyPerRound
                End If
                outOfSupplyMod += game.Data.SFTypeObj(tp).OutOfFuelAttack * unitWeightSupplyPerRound
            Else
                unitWeightSupplyPerRound = CInt(game.Data.SFObj(sf).Qty * 100 * game.Data.SFTypeObj(tp).TempAvgCombatMatrixDef)
                totalSupply += CInt((game.Data.SFTypeObj(tp).SupplyForAttackDef * 20 / weightSupplyPerRound) * game.Data.SFObj(sf).Qty)
                If game.Data.SFTypeObj(tp).FuelForAttackDef > 0 Then
                    totalFuelSupply += game.Data.SFTypeObj(tp).FuelForAttackDef * weightSupplyPerRound * game.Data.SFObj(sf).Qty
                    outOfFuelMod += game.Data.SFTypeObj(tp).OutOfFuelDefense * unitWeightSupplyPerRound
                    weightFuel += unitWeightSupplyPerRound
                End If
                outOfSupplyMod += game.Data.SFTypeObj(tp).OutOfSupplyDefense * unitWeightSupplyPerRound
            End If
            weightOutOfSupplyMod += unitWeightSupplyPerRound
        Next
        If weightOutOfSupplyMod > 0 Then outOfSupplyMod = outOfSupplyMod / CSng(weightOutOfSupplyMod)
        If weightFuel > 0 Then outOfFuelMod = outOfFuelMod / CSng(weightFuel)
        If totalSupply > 0 Then
            supply = CInt(100 * Math.Min(1, game.Data.UnitObj(unr).Supply / totalSupply))
        Else
            supply = 100
        End If
        If supply < 100 Then supply += CInt((100 - supply) * outOfSupplyMod)
        If game.Data.RuleVar(435) > 0 And totalFuelSupply > 0 And weightOutOfSupplyMod > 0 Then
            a3 = weightFuel / weightOutOfSupplyMod
            If a3 < 1 Then a3 = a3 * outOfFuelMod
            supplyBefore = supply
            supply = CInt(a3 * supplyBefore * Math.Min(1, game.Data.UnitObj(unr).Fuel / totalFuelSupply))
            supply += CInt((1 - a3) * supplyBefore)
        End If
        Return supply - 100
    End Function

#End Region

#Region "Action points and readiness"

    ''' <summary>
    ''' The lowest action points of the unit's subformations; only land ones with OnlyLand. 0 for a
    ''' unit without subformations, 9999 when none qualifies.
    ''' </summary>
    Public Function GetLowestAp(ByVal unr As Integer, Optional ByVal OnlyLand As Boolean = False) As Integer
        Dim i, sf, lowest As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        If game.Data.UnitObj(unr).SFCount = -1 Then Return 0
        lowest = 9999
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If OnlyLand = False Or game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 0 Then
                If game.Data.SFObj(sf).Ap < lowest Then lowest = game.Data.SFObj(sf).Ap
            End If
        Next
        Return lowest
    End Function

    ''' <summary>
    ''' The lowest action points of the air subformations, 0 without any.
    ''' </summary>
    Public Function GetLowestAirAp(ByVal unr As Integer) As Integer
        Dim i, sf, lowest As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        lowest = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then
                If lowest = -1 Or game.Data.SFObj(sf).Ap < lowest Then lowest = game.Data.SFObj(sf).Ap
            End If
        Next
        If lowest = -1 Then Return 0
        Return lowest
    End Function

    ''' <summary>
    ''' The lowest readiness of the air subformations, 0 without any. CapByAp counts each at the
    ''' lower of its readiness and its action points.
    ''' </summary>
    Public Function GetLowestAirRdn(ByVal unr As Integer, Optional ByVal CapByAp As Boolean = False) As Integer
        Dim i, sf, lowest, v As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        lowest = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then
                v = game.Data.SFObj(sf).Rdn
                If CapByAp And game.Data.SFObj(sf).Ap < v Then v = game.Data.SFObj(sf).Ap
                If lowest = -1 Or v < lowest Then lowest = v
            End If
        Next
        If lowest = -1 Then Return 0
        Return lowest
    End Function

    ''' <summary>
    ''' The AP an air mission of the unit pays per hex: the AirAPRule of its air subformation with
    ''' the shortest reach (the highest AirAPRule), at least 1. 100 without air subformations.
    ''' </summary>
    Public Function GetLowestAirApRule(ByVal unr As Integer) As Integer
        Dim i, sf, tp, rule As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 100
        rule = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 2 Then
                If game.Data.SFTypeObj(tp).AirAPRule > rule Then rule = game.Data.SFTypeObj(tp).AirAPRule
            End If
        Next
        If rule = -1 Then Return 100
        If rule < 1 Then rule = 1
        Return rule
    End Function

    ''' <summary>
    ''' The lowest action points of the land subformations that can fire at range minRange or
    ''' further (ArtRange), 0 without any.
    ''' </summary>
    Public Function GetLowestlandartAp(ByVal unr As Integer, ByVal minRange As Integer) As Integer
        Dim i, sf, tp, lowest As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        lowest = -1
        If minRange < 1 Then minRange = 1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 0 And game.Data.SFTypeObj(tp).ArtRange >= minRange Then
                If lowest = -1 Or game.Data.SFObj(sf).Ap < lowest Then lowest = game.Data.SFObj(sf).Ap
            End If
        Next
        If lowest = -1 Then Return 0
        Return lowest
    End Function

#End Region

#Region "Movement, weight and carrying"

    ''' <summary>
    ''' The slowest subformation of the unit: the one whose move type pays most to enter landscape
    ''' type lt (-1 is the landscape of rule 38). Returns its type, or with ReturnSF the
    ''' subformation itself; -1 when there is none. When the land carriers of the unit (CarryCap)
    ''' can carry all its other land troops, only the carriers count for land. theater above -1
    ''' only looks at subformations of that theater.
    ''' </summary>
    Public Function GetLowestSpeed(ByVal unr As Integer, Optional ByVal lt As Integer = -1, Optional ByVal ReturnSF As Boolean = False, Optional ByVal theater As Integer = -1) As Integer
        Dim slowest As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If lt = -1 Then lt = CInt(game.Data.RuleVar(38))
        If lt < 0 Or lt > game.Data.LandscapeTypeCounter Then lt = 0
        slowest = SlowestSF(unr, lt, -1, theater)
        If slowest = -1 Then Return -1
        If ReturnSF Then Return slowest
        Return game.Data.SFObj(slowest).Type
    End Function

    ''' <summary>
    ''' As GetLowestSpeed, but measured by what the move types pay on road type rt (-1 is road type
    ''' 0). Returns the subformation type, -1 when there is none.
    ''' </summary>
    Public Function GetLowestSpeedOnRoad(ByVal unr As Integer, Optional ByVal rt As Integer = -1) As Integer
        Dim slowest As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If rt < 0 Or rt > game.Data.RoadTypeCounter Then rt = 0
        If game.Data.RoadTypeCounter < 0 Then Return GetLowestSpeed(unr, -1, False, -1)
        slowest = SlowestSF(unr, -1, rt, -1)
        If slowest = -1 Then Return -1
        Return game.Data.SFObj(slowest).Type
    End Function

    ''' <summary>
    ''' The subformation of GetLowestSpeed (rt -1, landscape type lt) and GetLowestSpeedOnRoad (road
    ''' type rt): the one whose move type pays most there, -1 when there is none.
    ''' </summary>
    Private Function SlowestSF(ByVal unr As Integer, ByVal lt As Integer, ByVal rt As Integer, ByVal theater As Integer) As Integer
        Dim i, sf, tp, mt, cost, highest, slowest, carry As Integer
        Dim carried As Boolean
        carry = GetCarryCapPts(unr, 0)
        carried = False
        If carry > 0 Then
            If GetUnitWeightWithoutLandCarryCap(unr, False) <= carry Then carried = True
        End If
        highest = -1
        slowest = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If theater = -1 Or game.Data.SFTypeObj(tp).Theater = theater Then
                If carried = False Or game.Data.SFTypeObj(tp).Theater <> 0 Or game.Data.SFTypeObj(tp).CarryCap > 0 Then
                    mt = game.Data.SFObj(sf).MoveType
                    If mt = -1 Then mt = game.Data.SFTypeObj(tp).MoveType
                    cost = 0
                    If mt > -1 And mt <= 99 Then
                        If rt > -1 Then cost = game.Data.RoadTypeObj(rt).MoveCostOverrule(mt) Else cost = game.Data.LandscapeTypeObj(lt).MoveCost(mt)
                    End If
                    If slowest = -1 Or cost > highest Then
                        highest = cost
                        slowest = sf
                    End If
                End If
            End If
        Next
        Return slowest
    End Function

    ''' <summary>
    ''' The move type the unit moves with: that of its slowest subformation (GetLowestSpeed), so a
    ''' unit whose troops all fit on its trucks moves as its trucks do. -1 without subformations.
    ''' </summary>
    Public Function GetMoveType(ByVal unr As Integer) As Integer
        Dim sf, mt As Integer
        sf = GetLowestSpeed(unr, -1, True, -1)
        If sf = -1 Then Return -1
        mt = game.Data.SFObj(sf).MoveType
        If mt = -1 Then mt = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType
        Return mt
    End Function

    ''' <summary>
    ''' Which move type logo to show for a unit: x is the type and y the subformation of its slowest
    ''' subformation (GetLowestSpeed). Both are -1 when the unit has no subformations or, with
    ''' UseRecon, when recon.x is below 2 (not enough seen). y is -1 for a unit that cannot move.
    ''' </summary>
    Public Function GetMoveTypeLogo(ByVal unr As Integer, ByVal recon As Coordinate, Optional ByVal UseRecon As Boolean = True) As Coordinate
        Dim tc As New Coordinate
        Dim sf, mt As Integer
        tc.x = -1
        tc.y = -1
        If unr < 0 Or unr > game.Data.UnitCounter Then Return tc
        If UseRecon And recon.x < 2 Then Return tc
        sf = GetLowestSpeed(unr, -1, True, -1)
        If sf = -1 Then Return tc
        tc.x = game.Data.SFObj(sf).Type
        tc.y = sf
        mt = game.Data.SFObj(sf).MoveType
        If mt = -1 Then mt = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType
        If mt < 0 Then tc.y = -1
        Return tc
    End Function

    ''' <summary>
    ''' The least the whole unit pays to enter any landscape type: for each type the cost of its
    ''' slowest move type, the lowest of these. NoSea skips sea landscapes. 9999 when nothing fits.
    ''' </summary>
    Public Function GetLowestMoveCostForAI(ByVal unr As Integer, Optional ByVal NoSea As Boolean = True) As Integer
        Dim lt, i, sf, mt, cost, worst, lowest As Integer
        lowest = 9999
        If unr < 0 Or unr > game.Data.UnitCounter Then Return lowest
        If game.Data.UnitObj(unr).SFCount < 0 Then Return lowest
        For lt = 0 To game.Data.LandscapeTypeCounter
            If NoSea = False Or game.Data.LandscapeTypeObj(lt).IsSea = False Then
                worst = 0
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    sf = game.Data.UnitObj(unr).SFList(i)
                    mt = game.Data.SFObj(sf).MoveType
                    If mt = -1 Then mt = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType
                    cost = 9999
                    If mt > -1 And mt <= 99 Then cost = game.Data.LandscapeTypeObj(lt).MoveCost(mt)
                    If cost > worst Then worst = cost
                Next
                If worst > 0 And worst < lowest Then lowest = worst
            End If
        Next
        Return lowest
    End Function

    ''' <summary>
    ''' Weight of the unit: Qty * Weight of its subformations, or Qty * Weight2 (the logistical
    ''' weight) with UseWeight2. IncludeSupply adds its supply at the supply weight of rule 33.
    ''' </summary>
    Public Function GetUnitWeight(ByVal unr As Integer, Optional ByVal IncludeSupply As Boolean = False, Optional ByVal UseWeight2 As Boolean = False) As Integer
        Dim i, sf, tp As Integer
        Dim w As Single
        w = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If UseWeight2 Then
                w += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).Weight2
            Else
                w += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).Weight
            End If
        Next
        If IncludeSupply Then w += game.Data.UnitObj(unr).Supply * game.Data.RuleVar(33)
        Return CInt(w)
    End Function

    ''' <summary>
    ''' Weight of the land troops that need carrying: land subformations without a CarryCap of
    ''' their own. IncludeSupply adds the unit's supply at the supply weight of rule 33.
    ''' </summary>
    Public Function GetUnitWeightWithoutLandCarryCap(ByVal unr As Integer, Optional ByVal IncludeSupply As Boolean = False) As Integer
        Dim i, sf, tp As Integer
        Dim w As Single
        w = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 0 And game.Data.SFTypeObj(tp).CarryCap <= 0 Then
                w += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).Weight
            End If
        Next
        If IncludeSupply Then w += game.Data.UnitObj(unr).Supply * game.Data.RuleVar(33)
        Return CInt(w)
    End Function

    ''' <summary>
    ''' Carry capacity (Qty * CarryCap) of the unit's subformations of one theater.
    ''' </summary>
    Public Function GetCarryCapPts(ByVal unr As Integer, Optional ByVal theater As Integer = 0) As Integer
        Dim i, sf, tp, cap As Integer
        cap = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = theater And game.Data.SFTypeObj(tp).CarryCap > 0 Then
                cap += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).CarryCap
            End If
        Next
        Return cap
    End Function

    ''' <summary>
    ''' Carry capacity of the unit's subformations of one theater; with NetOfPassengers less the
    ''' weight of the units it carries now. Never below 0.
    ''' </summary>
    Public Function GetUnitCarryCap(ByVal unr As Integer, ByVal theater As Integer, Optional ByVal NetOfPassengers As Boolean = False) As Integer
        Dim i, cap As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        cap = GetCarryCapPts(unr, theater)
        If NetOfPassengers Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                If game.Data.UnitObj(unr).PassengerList(i) > -1 Then cap -= GetUnitWeight(game.Data.UnitObj(unr).PassengerList(i), False, False)
            Next
        End If
        If cap < 0 Then cap = 0
        Return cap
    End Function

    ''' <summary>
    ''' The largest troop Size (type var 22) in the unit: an air bridge must take at least this.
    ''' </summary>
    Public Function GetHighestSizeForAirBridge(ByVal unr As Integer) As Integer
        Dim i, sf, tp, size As Integer
        size = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).SFTypeVar(22) > size Then size = game.Data.SFTypeObj(tp).SFTypeVar(22)
        Next
        Return size
    End Function

    ''' <summary>
    ''' The regime slot a fuel need is taken from under rule 949: the value of the hex lib var
    ''' "oilN" (N the rule value) at x, y when above 0, else slot unchanged.
    ''' </summary>
    Public Function GetFuelSlot949(ByVal slot As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Dim libvar, v As Integer
        If game.Data.RuleVar(949) < 1 Then Return slot
        If x < 0 Or y < 0 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return slot
        libvar = game.Data.FindLibVar("oil" & Trim(Str(CInt(game.Data.RuleVar(949)))), "")
        If libvar < 0 Then Return slot
        v = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(libvar)
        If v > 0 Then Return v
        Return slot
    End Function

#End Region

#Region "Ranges"

    ''' <summary>
    ''' The longest artillery range (ArtRange) among the unit's subformations of one theater; 0 when
    ''' it cannot fire at range.
    ''' </summary>
    Public Function GetMaxArtRange(ByVal unr As Integer, Optional ByVal theater As Integer = 0) As Integer
        Dim i, sf, tp, range As Integer
        range = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = theater Then
                If game.Data.SFTypeObj(tp).ArtRange > range Then range = game.Data.SFTypeObj(tp).ArtRange
            End If
        Next
        Return range
    End Function

    ''' <summary>
    ''' The longest artillery range among all the unit's subformations, read from tdata.
    ''' </summary>
    Public Function GetUnitBestArtRange(ByVal unr As Integer, ByRef tdata As DataClass) As Integer
        Dim i, sf, range As Integer
        range = 0
        If unr < 0 Or unr > tdata.UnitCounter Then Return 0
        For i = 0 To tdata.UnitObj(unr).SFCount
            sf = tdata.UnitObj(unr).SFList(i)
            If tdata.SFTypeObj(tdata.SFObj(sf).Type).ArtRange > range Then range = tdata.SFTypeObj(tdata.SFObj(sf).Type).ArtRange
        Next
        Return range
    End Function

    Public Function GetMaxAARange(ByVal unr As Integer) As Integer
        Dim i, sf, range As Integer
        range = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).AARange > range Then range = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).AARange
        Next
        Return range
    End Function

    ''' <summary>
    ''' How many hexes the unit's air missions reach with full action points: 100 / AirAPRule of
    ''' its air subformation with the shortest reach, rounded down. 0 without air subformations.
    ''' </summary>
    Public Function GetMaxAirRange(ByVal unr As Integer) As Integer
        Dim i, sf, tp, range, r As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        range = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 2 Then
                r = CInt(Math.Floor(100 / Math.Max(1, game.Data.SFTypeObj(tp).AirAPRule)))
                If range = -1 Or r < range Then range = r
            End If
        Next
        If range = -1 Then Return 0
        Return range
    End Function

    ''' <summary>
    ''' How many hexes the unit's air missions reach now: the lower of its lowest air action points
    ''' and lowest air readiness, divided by GetLowestAirApRule and rounded down. -1 without air
    ''' subformations.
    ''' </summary>
    Public Function GetUnitAirRangeInHex(ByVal unr As Integer) As Integer
        Dim p, q As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If HasUnitAirSF(unr) = False Then Return -1
        p = GetLowestAirAp(unr)
        q = GetLowestAirRdn(unr, False)
        If q < p Then p = q
        Return CInt(Math.Floor(p / GetLowestAirApRule(unr)))
    End Function

    ''' <summary>
    ''' Share, in percent, of the unit's artillery (ArtRange above 0): by power points with ByPower,
    ''' else by quantity.
    ''' </summary>
    Public Function GetArtPercent(ByVal unr As Integer, Optional ByVal ByPower As Boolean = True) As Integer
        Dim i, sf, tp, part, all, w As Integer
        part = 0
        all = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            w = game.Data.SFObj(sf).Qty
            If ByPower Then w = w * game.Data.SFTypeObj(tp).PowerPts
            all += w
            If game.Data.SFTypeObj(tp).ArtRange > 0 Then part += w
        Next
        If all < 1 Then Return 0
        Return CInt(100 * part / all)
    End Function

    ''' <summary>
    ''' Share, in percent, of the unit that can give direct fire at range (directRange above 0): by
    ''' power points with ByPower, else by quantity.
    ''' </summary>
    Public Function GetDirectPercent(ByVal unr As Integer, Optional ByVal ByPower As Boolean = True) As Integer
        Dim i, sf, tp, part, all, w As Integer
        part = 0
        all = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            w = game.Data.SFObj(sf).Qty
            If ByPower Then w = w * game.Data.SFTypeObj(tp).PowerPts
            all += w
            If game.Data.SFTypeObj(tp).directRange > 0 Then part += w
        Next
        If all < 1 Then Return 0
        Return CInt(100 * part / all)
    End Function

#End Region

#Region "Stacking and entrenchment"

    ''' <summary>
    ''' Stack points of the unit in a hex: Frontage * Qty of its subformations that are not air.
    ''' </summary>
    Public Function GetUnitStackPts(ByVal unr As Integer) As Integer
        Dim i, sf, tp, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater <> 2 Then pts += game.Data.SFTypeObj(tp).Frontage * game.Data.SFObj(sf).Qty
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Stack points (Frontage * Qty) of the unit's air subformations.
    ''' </summary>
    Public Function GetUnitStackPtsAir(ByVal unr As Integer) As Integer
        Dim i, sf, tp, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 2 Then pts += game.Data.SFTypeObj(tp).Frontage * game.Data.SFObj(sf).Qty
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Stack points an air attack of the unit puts in the air-to-ground battle: Frontage * Qty of
    ''' its air subformations that still have readiness.
    ''' </summary>
    Public Function GetUnitairStackPts(ByVal unr As Integer) As Integer
        Dim i, sf, tp, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 2 And game.Data.SFObj(sf).Rdn > 0 Then pts += game.Data.SFTypeObj(tp).Frontage * game.Data.SFObj(sf).Qty
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Stack points an artillery attack of the unit puts in: Frontage * Qty of its subformations
    ''' with an ArtRange.
    ''' </summary>
    Public Function GetUnitartStackPts(ByVal unr As Integer) As Integer
        Dim i, sf, tp, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).ArtRange > 0 Then pts += game.Data.SFTypeObj(tp).Frontage * game.Data.SFObj(sf).Qty
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Stack points of all units in play in the hex.
    ''' </summary>
    Public Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim i, u, pts As Integer
        pts = 0
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Return 0
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            If game.Data.UnitObj(u).PreDef = -1 Then pts += GetUnitStackPts(u)
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Stack points the units of regime regnr (sub-regimes included) will have in the hex once
    ''' the planned moves are made: units count at TempX, TempY when set, else where they stand.
    ''' </summary>
    Public Function GetHexStackPtsPrognosed(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Integer
        Dim u, ux, uy, pts As Integer
        pts = 0
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                If GetRegime(game.Data.UnitObj(u).Regime) = GetRegime(regnr) Then
                    ux = game.Data.UnitObj(u).X
                    uy = game.Data.UnitObj(u).Y
                    If game.Data.UnitObj(u).TempX > -1 Then
                        ux = game.Data.UnitObj(u).TempX
                        uy = game.Data.UnitObj(u).TempY
                    End If
                    If ux = x And uy = y Then pts += GetUnitStackPts(u)
                End If
            End If
        Next
        Return pts
    End Function

    ''' <summary>
    ''' How full the unit's hex is: its stack points as a percentage of the hex stack maximum of
    ''' rule 30.
    ''' </summary>
    Public Function GetStackPercent(ByVal unr As Integer) As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        If game.Data.UnitObj(unr).X < 0 Then Return 0
        Return CInt(100 * GetHexStackPts(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map) / Math.Max(1, game.Data.RuleVar(30)))
    End Function

    ''' <summary>
    ''' How well the hex suits the air unit as a base, from -1 to 1: the share of the air stack
    ''' capacity (TopAirStack) of the location there that stays free once the unit has landed next
    ''' to the other air units of its side. -1 for a hex without such a location.
    ''' </summary>
    Public Function GetAirFieldStackModifier(ByVal x As Integer, ByVal y As Integer, ByVal unr As Integer) As Single
        Dim loc, cap, used, i, u As Integer
        Dim r As Single
        If x < 0 Or y < 0 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return -1
        loc = game.Data.MapObj(0).HexObj(x, y).Location
        If loc < 0 Then Return -1
        cap = game.Data.LocTypeObj(game.Data.LocObj(loc).Type).TopAirStack
        If cap <= 0 Then Return -1
        used = 0
        For i = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(0).HexObj(x, y).UnitList(i)
            If u <> unr And game.Data.UnitObj(u).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(u).Regime) = GetRegime(game.Data.UnitObj(unr).Regime) Then used += GetUnitStackPtsAir(u)
            End If
        Next
        r = (cap - used - GetUnitStackPtsAir(unr)) / cap
        If r > 1 Then r = 1
        If r < -1 Then r = -1
        Return r
    End Function

    ''' <summary>
    ''' The entrenchment a subformation of unit group ugr gets for free in the hex: DefBonus of the
    ''' landscape plus that of the location picture's landscape.
    ''' </summary>
    Public Function GetMinimumEntrench(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal ugr As Integer) As Integer
        Dim lt, loc, v As Integer
        If x < 0 Or y < 0 Or map < 0 Then Return 0
        If ugr < 0 Or ugr > 99 Then Return 0
        lt = game.Data.MapObj(map).HexObj(x, y).LandscapeType
        v = CInt(game.Data.LandscapeTypeObj(lt).DefBonus(ugr))
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        If loc > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > -1 Then
                v += CInt(game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonus(ugr))
            End If
        End If
        If v > 9999 Then v = 9999
        Return v
    End Function

    ''' <summary>
    ''' The most entrenchment a subformation of unit group ugr can have in the hex: DefBonusMax of
    ''' the landscape plus that of the location picture's landscape.
    ''' </summary>
    Public Function GetMaximumEntrench(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal ugr As Integer) As Integer
        Dim lt, loc, v As Integer
        If x < 0 Or y < 0 Or map < 0 Then Return 9999
        If ugr < 0 Or ugr > 99 Then Return 9999
        lt = game.Data.MapObj(map).HexObj(x, y).LandscapeType
        v = CInt(game.Data.LandscapeTypeObj(lt).DefBonusMax(ugr))
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        If loc > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > -1 Then
                v += CInt(game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonusMax(ugr))
            End If
        End If
        If v > 9999 Then v = 9999
        Return v
    End Function

#End Region

#Region "Staff and HQ"

    ''' <summary>
    ''' Staff points of the unit: Qty * StaffPts of its subformations.
    ''' </summary>
    Public Function GetStaffPoints(ByVal unr As Integer) As Integer
        Dim i, sf, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts
        Next
        Return pts
    End Function

    ''' <summary>
    ''' The staff points HQ hq needs: the land power of the units directly under it.
    ''' </summary>
    Public Function GetStaffNeeded(ByVal hq As Integer) As Integer
        Return GetGroupPowerPoints(hq)
    End Function

    ''' <summary>
    ''' Staff points of HQ hq as a percentage of what it needs, with extraStaff points and
    ''' extraPower power points added to either side. UseRdn counts each staff subformation at its
    ''' readiness. An HQ that needs nothing is at 100.
    ''' </summary>
    Public Function GetStaffPercent(ByVal hq As Integer, Optional ByVal UseRdn As Boolean = False, Optional ByVal extraStaff As Integer = 0, Optional ByVal extraPower As Integer = 0) As Integer
        Dim i, sf, needed As Integer
        Dim staff As Single
        If hq < 0 Or hq > game.Data.UnitCounter Then Return 0
        staff = 0
        For i = 0 To game.Data.UnitObj(hq).SFCount
            sf = game.Data.UnitObj(hq).SFList(i)
            If UseRdn Then
                staff += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts * (game.Data.SFObj(sf).Rdn / 100)
            Else
                staff += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts
            End If
        Next
        staff += extraStaff
        needed = GetStaffNeeded(hq) + extraPower
        If needed <= 0 Then Return 100
        Return CInt(100 * staff / needed)
    End Function

    ''' <summary>
    ''' The combat modifier of the commander of HQ hq (its historical unit's CombatMod, in percent)
    ''' as a fraction: 15 gives 0.15.
    ''' </summary>
    Public Function GetStaffCombatMod(ByVal hq As Integer) As Single
        If hq < 0 Or hq > game.Data.UnitCounter Then Return 0
        If game.Data.UnitObj(hq).Historical < 0 Then Return 0
        Return game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).CombatMod / 100.0F
    End Function

    ''' <summary>
    ''' The morale modifier of the commander of HQ hq (its historical unit's MoraleMod, in percent)
    ''' as a fraction.
    ''' </summary>
    Public Function GetStaffMoraleMod(ByVal hq As Integer) As Single
        If hq < 0 Or hq > game.Data.UnitCounter Then Return 0
        If game.Data.UnitObj(hq).Historical < 0 Then Return 0
        Return game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).MoraleMod / 100.0F
    End Function

    ''' <summary>
    ''' The HQ power of a unit in percent: 100 within rule 73 hexes of its HQ, rule 74 percent less
    ''' for every hex beyond, never below 0; 0 without an HQ. With Prognosis planned positions
    ''' (TempX, TempY) are used where set.
    ''' </summary>
    Public Function Gethqpow(ByVal unr As Integer, Optional ByVal Prognosis As Boolean = False) As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        Return Gethqpowifhqis(unr, game.Data.UnitObj(unr).HQ, Prognosis)
    End Function

    ''' <summary>
    ''' The HQ power the unit would have if hq were its HQ (see Gethqpow). Regimes played by the AI
    ''' use rule 987 for the full-power distance when it is set.
    ''' </summary>
    Public Function Gethqpowifhqis(ByVal unr As Integer, ByVal hq As Integer, Optional ByVal Prognosis As Boolean = False) As Integer
        Dim ux, uy, hx, hy, dist, range, pow As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        If hq < 0 Or hq > game.Data.UnitCounter Then Return 0
        ux = game.Data.UnitObj(unr).X
        uy = game.Data.UnitObj(unr).Y
        hx = game.Data.UnitObj(hq).X
        hy = game.Data.UnitObj(hq).Y
        If Prognosis Then
            If game.Data.UnitObj(unr).TempX > -1 Then
                ux = game.Data.UnitObj(unr).TempX
                uy = game.Data.UnitObj(unr).TempY
            End If
            If game.Data.UnitObj(hq).TempX > -1 Then
                hx = game.Data.UnitObj(hq).TempX
                hy = game.Data.UnitObj(hq).TempY
            End If
        End If
        If ux < 0 Or hx < 0 Then Return 0
        dist = Distance(ux, uy, game.Data.UnitObj(unr).Map, hx, hy, game.Data.UnitObj(hq).Map, 9999)
        range = CInt(game.Data.RuleVar(73))
        If game.Data.UnitObj(unr).Regime > -1 Then
            If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI And game.Data.RuleVar(987) > 0 Then range = CInt(game.Data.RuleVar(987))
        End If
        If dist <= range Then Return 100
        pow = CInt(100 - (dist - range) * game.Data.RuleVar(74))
        If pow < 0 Then pow = 0
        Return pow
    End Function

    ''' <summary>
    ''' The combat bonus in percent HQ hq gives at full HQ power: rule 140 times its staff level
    ''' plus its commander's combat modifier times its staff level at readiness, each level capped
    ''' at 100%. With rule 927 only corps HQs (historical type 5) give it.
    ''' </summary>
    Public Function GetRealHqCombatImprovementPercentage(ByVal hq As Integer) As Integer
        Dim so1, so2 As Integer
        If hq < 0 Or hq > game.Data.UnitCounter Then Return 0
        If game.Data.RuleVar(927) = 1 Then
            If game.Data.UnitObj(hq).Historical < 0 Then Return 0
            If game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).Type <> 5 Then Return 0
        End If
        so1 = Math.Min(100, GetStaffPercent(hq, False, 0, 0))
        so2 = Math.Min(100, GetStaffPercent(hq, True, 0, 0))
        Return CInt(100 * (game.Data.RuleVar(140) * (so1 / 100) + GetStaffCombatMod(hq) * (so2 / 100)))
    End Function

    ''' <summary>
    ''' The unit's combat strength in percent of its bare strength from its HQ's staff and
    ''' commander: 100 plus GetRealHqCombatImprovementPercentage of its HQ (100 without an HQ).
    ''' </summary>
    Public Function GetCombatImprovePercent(ByVal unr As Integer) As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 100
        If game.Data.UnitObj(unr).HQ < 0 Then Return 100
        Return 100 + GetRealHqCombatImprovementPercentage(game.Data.UnitObj(unr).HQ)
    End Function

    ''' <summary>
    ''' The unit's replacement request (SOReplacementPercent) as its chain of command allows it,
    ''' up to HQ stopAt (-1: the whole chain): the lowest value met, at most 100. A value of 999 or
    ''' more on the unit or an HQ above it marks priority: the result is then 999 unless a lower
    ''' value on the chain holds it back.
    ''' </summary>
    Public Function GetAggregatedReplacementRequest(ByVal unr As Integer, Optional ByVal stopAt As Integer = -1) As Integer
        Dim h, v, lowest, steps As Integer
        Dim anyPriority As Boolean
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        lowest = 100
        anyPriority = False
        h = unr
        steps = 0
        Do While h > -1 And steps < 50
            v = game.Data.UnitObj(h).SOReplacementPercent
            If v >= 999 Then
                anyPriority = True
            ElseIf v < lowest Then
                lowest = v
            End If
            If h = stopAt Then Exit Do
            h = game.Data.UnitObj(h).HQ
            steps += 1
        Loop
        If anyPriority And lowest >= 100 Then Return 999
        Return lowest
    End Function

    ''' <summary>
    ''' As GetAggregatedReplacementRequest, for the supply request (SOSupReqPercent).
    ''' </summary>
    Public Function GetAggregatedSupplyRequest(ByVal unr As Integer, Optional ByVal stopAt As Integer = -1) As Integer
        Dim h, v, lowest, steps As Integer
        Dim anyPriority As Boolean
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        lowest = 100
        anyPriority = False
        h = unr
        steps = 0
        Do While h > -1 And steps < 50
            v = game.Data.UnitObj(h).SOSupReqPercent
            If v >= 999 Then
                anyPriority = True
            ElseIf v < lowest Then
                lowest = v
            End If
            If h = stopAt Then Exit Do
            h = game.Data.UnitObj(h).HQ
            steps += 1
        Loop
        If anyPriority And lowest >= 100 Then Return 999
        Return lowest
    End Function

#End Region

#Region "Recon, ZOC and engineering"

    ''' <summary>
    ''' Recon points of the unit's subformations of one theater: Qty * ReconPts, each counted at
    ''' its readiness with UseRdn.
    ''' </summary>
    Public Function GetUnitRecon(ByVal unr As Integer, ByVal theater As Integer, Optional ByVal UseRdn As Boolean = False) As Integer
        Dim i, sf, tp As Integer
        Dim pts As Single
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = theater Then
                If UseRdn Then
                    pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).ReconPts * (game.Data.SFObj(sf).Rdn / 100)
                Else
                    pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).ReconPts
                End If
            End If
        Next
        Return CInt(pts)
    End Function

    ''' <summary>
    ''' How much regime regnr sees of the unit. y is its recon points on the unit's hex (on its own
    ''' turn at least the hex's MaxRecon) less the unit's hide points: the lowest HidePts among its
    ''' subformations plus those of the landscape (none with NoHide). Below rule 8 recon points y
    ''' is 0. x is the level: 0 unseen, 1 seen (y at least 1), 2 partly known (y at least rule 55),
    ''' 3 fully known (y at least rule 56).
    ''' </summary>
    Public Function GetReconMinusHide(ByVal unr As Integer, ByVal regnr As Integer, Optional ByVal NoHide As Boolean = False) As Coordinate
        Dim tc As New Coordinate
        Dim x, y, map, recon, hide, lowest, i, sf As Integer
        tc.x = 0
        tc.y = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return tc
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        map = game.Data.UnitObj(unr).Map
        If x < 0 Or y < 0 Then Return tc
        tc.map = map
        If regnr < 0 Then
            tc.x = 3
            tc.y = 999
            Return tc
        End If
        recon = game.Data.MapObj(map).HexObj(x, y).ReconPts(regnr)
        If game.Data.Turn = regnr Then recon = Math.Max(recon, game.Data.MapObj(map).HexObj(x, y).MaxRecon)
        If recon < game.Data.RuleVar(8) Then Return tc
        hide = 0
        If NoHide = False Then
            lowest = -1
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sf = game.Data.UnitObj(unr).SFList(i)
                If lowest = -1 Or game.Data.SFTypeObj(game.Data.SFObj(sf).Type).HidePts < lowest Then lowest = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).HidePts
            Next
            If lowest > 0 Then hide = lowest
            hide += game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).HidePts
        End If
        tc.y = recon - hide
        If tc.y < 0 Then tc.y = 0
        If tc.y >= game.Data.RuleVar(56) Then
            tc.x = 3
        ElseIf tc.y >= game.Data.RuleVar(55) Then
            tc.x = 2
        ElseIf tc.y >= 1 Then
            tc.x = 1
        End If
        Return tc
    End Function

    ''' <summary>
    ''' Zone of control points the unit puts on hexes: the power points of its land subformations.
    ''' </summary>
    Public Function GetUnitZOC(ByVal unr As Integer) As Integer
        Dim i, sf, tp, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 0 Then pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Engineering points the unit has saved up: the EP of its subformations.
    ''' </summary>
    Public Function GetUnitEP(ByVal unr As Integer) As Integer
        Dim i, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            pts += game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).EP
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Engineering points a subformation gains in a turn at full action points: Qty * EP of its
    ''' type. The caller scales it by the AP of the turn.
    ''' </summary>
    Public Function GetSfEPGrowth(ByVal sf As Integer) As Integer
        If sf < 0 Or sf > game.Data.SFCounter Then Return 0
        Return game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).EP
    End Function

    Public Function GetUnitEPGrowth(ByVal unr As Integer) As Integer
        Dim i, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            pts += GetSfEPGrowth(game.Data.UnitObj(unr).SFList(i))
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Points the unit brings to blowing a bridge: Qty * BlowBridgePts of its subformations.
    ''' </summary>
    Public Function GetBlowBridgePts(ByVal unr As Integer) As Integer
        Dim i, sf, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).BlowBridgePts
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Stockpile the unit can hold: Qty * StockpileMax of its subformations.
    ''' </summary>
    Public Function GetMaxStockpile(ByVal unr As Integer) As Integer
        Dim i, sf, pts As Integer
        pts = 0
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            pts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StockpileMax
        Next
        Return pts
    End Function

    ''' <summary>
    ''' The people the unit stands for: those of its largest subformation, or the people of its
    ''' regime when it has none.
    ''' </summary>
    Public Function GetUnitPeople(ByVal unr As Integer) As Integer
        Dim i, sf, most, people As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        most = -1
        people = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Qty > most Then
                most = game.Data.SFObj(sf).Qty
                people = game.Data.SFObj(sf).People
            End If
        Next
        If people > -1 Then Return people
        If game.Data.UnitObj(unr).Regime > -1 Then Return game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People
        Return 0
    End Function

#End Region

#Region "Production and supply"

    ''' <summary>
    ''' Production points location loc gives its slot this turn: the type's MaxProd scaled by the
    ''' structural points left and by the slot's ProdPercent. (The regime's ProdBonus is its AI
    ''' speed, CheckAISpeed, and plays no part.) WithRemainder adds the points the slot saved up.
    ''' </summary>
    Public Function GetProdPtsForLoc(ByVal loc As Integer, ByVal slot As Integer, Optional ByVal WithRemainder As Boolean = True) As Integer
        Dim lt As Integer
        Dim pts As Single
        If loc < 0 Or loc > game.Data.LocCounter Then Return 0
        If slot < 0 Or slot > 3 Then Return 0
        lt = game.Data.LocObj(loc).Type
        pts = game.Data.LocTypeObj(lt).MaxProd
        If game.Data.LocTypeObj(lt).StructuralPts > 0 Then pts = pts * Math.Min(1, game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(lt).StructuralPts)
        pts = pts * game.Data.LocObj(loc).ProdPercent(slot) / 100
        If WithRemainder Then pts += game.Data.LocObj(loc).ProdPointRemainder(slot)
        Return CInt(Int(pts))
    End Function

    ''' <summary>
    ''' How many items the slot of location loc makes this turn: its production points
    ''' (GetProdPtsForLoc) over the item's ProdWeight, limited, unless IgnoreRegimeSlots, by the
    ''' regime slot stocks the item costs. WithMultiplier counts the item's Multiplier in.
    ''' </summary>
    Public Function GetEstimatedProduction(ByVal slot As Integer, ByVal loc As Integer, Optional ByVal WithRemainder As Boolean = True, Optional ByVal WithMultiplier As Boolean = False, Optional ByVal IgnoreRegimeSlots As Boolean = False) As Single
        Dim k, d, owner, rslot As Integer
        Dim est, afford As Single
        If loc < 0 Or loc > game.Data.LocCounter Then Return 0
        If slot < 0 Or slot > 3 Then Return 0
        k = game.Data.LocObj(loc).Production(slot)
        If k < 0 Then Return 0
        If game.Data.ItemTypeObj(k).ProdWeight <= 0 Then Return 0
        est = GetProdPtsForLoc(loc, slot, WithRemainder) / game.Data.ItemTypeObj(k).ProdWeight
        If IgnoreRegimeSlots = False Then
            owner = game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime
            If owner < 0 Then owner = game.Data.Turn
            If owner > -1 Then
                For d = 0 To 4
                    rslot = game.Data.ItemTypeObj(k).RegimeSlotsCost(d)
                    If rslot > -1 And game.Data.ItemTypeObj(k).RegimeSlotsCostQty(d) > 0 Then
                        afford = Int(game.Data.RegimeObj(owner).RegimeSlot(rslot) / game.Data.ItemTypeObj(k).RegimeSlotsCostQty(d))
                        If afford < 0 Then afford = 0
                        If afford < est Then est = afford
                    End If
                Next
            End If
        End If
        If est < 0 Then est = 0
        If WithMultiplier Then est = est * game.Data.ItemTypeObj(k).Multiplier
        Return est
    End Function

    ''' <summary>
    ''' A unit of the regime whose turn it is at the hex to take new troops of type sftype: first
    ''' one that already has that type with people people and move type mt, else one without naval
    ''' and air troops that is no HQ, else any. -1 when there is none.
    ''' </summary>
    Public Function GetAnyUnitForProduction(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal mt As Integer) As Integer
        Dim i, j, u, sf, landUnit, anyUnit As Integer
        Dim landOnly As Boolean
        If x < 0 Or y < 0 Or map < 0 Then Return -1
        landUnit = -1
        anyUnit = -1
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).PreDef = -1 Then
                landOnly = True
                For j = 0 To game.Data.UnitObj(u).SFCount
                    sf = game.Data.UnitObj(u).SFList(j)
                    If game.Data.SFObj(sf).Type = sftype And game.Data.SFObj(sf).People = people And game.Data.SFObj(sf).MoveType = mt Then Return u
                    If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater <> 0 Then landOnly = False
                Next
                If landUnit = -1 And landOnly And game.Data.UnitObj(u).IsHQ = False Then landUnit = u
                If anyUnit = -1 Then anyUnit = u
            End If
        Next
        If landUnit > -1 Then Return landUnit
        Return anyUnit
    End Function

    ''' <summary>
    ''' A naval unit of the regime whose turn it is at the hex to take new ships of type sftype:
    ''' first one that already has that type with people people and move type mt, else any unit
    ''' with naval troops. -1 when there is none.
    ''' </summary>
    Public Function GetNavyUnitForProduction(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal mt As Integer) As Integer
        Dim i, j, u, sf, navyUnit As Integer
        If x < 0 Or y < 0 Or map < 0 Then Return -1
        navyUnit = -1
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).PreDef = -1 Then
                For j = 0 To game.Data.UnitObj(u).SFCount
                    sf = game.Data.UnitObj(u).SFList(j)
                    If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 1 Then
                        If game.Data.SFObj(sf).Type = sftype And game.Data.SFObj(sf).People = people And game.Data.SFObj(sf).MoveType = mt Then Return u
                        If navyUnit = -1 Then navyUnit = u
                    End If
                Next
            End If
        Next
        Return navyUnit
    End Function

    ''' <summary>
    ''' The percentage of supply lost on the way from (x1, y1) to (x2, y2) to enemy interdiction:
    ''' the anti-supply of the units hostile to the regime whose turn it is on the path of the last
    ''' move prediction (AntiSupplyOnRoute), capped at 100.
    ''' </summary>
    Public Function GetAntiSupply(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim total, i, reg As Integer
        Dim share As SimpleList
        total = 0
        reg = game.Data.Turn
        If reg < 0 And x1 > -1 And y1 > -1 Then reg = game.Data.MapObj(map1).HexObj(x1, y1).Regime
        If reg < 0 Then Return 0
        If x2 < 0 Or y2 < 0 Or map2 < 0 Then Return 0
        share = AntiSupplyOnRoute(x1, y1, map1, x2, y2, map2, reg)
        For i = 0 To share.Counter
            total += share.Weight(i)
        Next
        If total > 100 Then total = 100
        Return total
    End Function

    ''' <summary>
    ''' The logistical bonus (LocationType.Logistical) of the hex for the regime whose turn it is:
    ''' the higher one of its two locations, 0 on a hex it does not hold.
    ''' </summary>
    Public Function GetLogisticalBonus(ByVal x As Integer, ByVal y As Integer, Optional ByVal style As Integer = 0) As Integer
        Dim loc, bonus As Integer
        bonus = 0
        If x < 0 Or y < 0 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return 0
        If game.Data.MapObj(0).HexObj(x, y).Regime <> game.Data.Turn Then Return 0
        loc = game.Data.MapObj(0).HexObj(x, y).Location
        If loc > -1 Then bonus = game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Logistical
        loc = game.Data.MapObj(0).HexObj(x, y).Location2
        If loc > -1 Then bonus = Math.Max(bonus, game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Logistical)
        Return bonus
    End Function

    ''' <summary>
    ''' The traffic levels of the six lanes leaving hex x, y for the regime whose turn it is, kept
    ''' in its Trafic(0) matrix: 3 bits a lane (levels 0 to 7, lane 0 in the lowest bits), then one
    ''' bit each that turns the level off for trucks, rail and pull. A hex without a stored value
    ''' has level 0 on every lane for all three.
    ''' </summary>
    Public Function GetLisTraffic(ByVal x As Integer, ByVal y As Integer) As NeighboursExtra
        Dim t As New NeighboursExtra
        Dim v, d As Integer
        For d = 0 To 5
            t.data(d) = 0
        Next
        If game.Data.Turn < 0 Then Return t
        If IsNothing(game.Data.RegimeObj(game.Data.Turn).Trafic) Then Return t
        If IsNothing(game.Data.RegimeObj(game.Data.Turn).Trafic(0)) Then Return t
        If x < 0 Or y < 0 Or x > game.Data.RegimeObj(game.Data.Turn).Trafic(0).Value.GetUpperBound(0) Or y > game.Data.RegimeObj(game.Data.Turn).Trafic(0).Value.GetUpperBound(1) Then Return t
        v = game.Data.RegimeObj(game.Data.Turn).Trafic(0).Value(x, y)
        If v < 0 Then Return t
        For d = 0 To 5
            t.data(d) = (v >> (3 * d)) And 7
        Next
        t.truck = ((v >> 18) And 1) = 0
        t.rail = ((v >> 19) And 1) = 0
        t.pull = ((v >> 20) And 1) = 0
        Return t
    End Function

#End Region

#Region "Combat"

    ''' <summary>
    ''' The units that give intercept fire on unit unr when it is at x, y: units in play of regimes
    ''' hostile to it with an intercept fire standing order (SOInterceptFire above 0) that see the
    ''' hex and have a land subformation with readiness whose directRange reaches it, no further
    ''' than maxDist.
    ''' </summary>
    Public Function GetInterceptFireUnits(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal maxDist As Integer = 9999) As UnitList
        Dim ul As New UnitList
        Dim u, i, sf, tp, range, d, map, reg As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return ul
        If x < 0 Or y < 0 Then Return ul
        map = game.Data.UnitObj(unr).Map
        reg = game.Data.UnitObj(unr).Regime
        If reg < 0 Then Return ul
        For u = 0 To game.Data.UnitCounter
            If u <> unr And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Map = map And game.Data.UnitObj(u).SOInterceptFire > 0 Then
                If game.Data.UnitObj(u).Regime > -1 Then
                    If IsHostileNotSelf(reg, game.Data.UnitObj(u).Regime) Then
                        If game.Data.MapObj(map).HexObj(x, y).ReconPts(game.Data.UnitObj(u).Regime) >= 1 Then
                            range = 0
                            For i = 0 To game.Data.UnitObj(u).SFCount
                                sf = game.Data.UnitObj(u).SFList(i)
                                tp = game.Data.SFObj(sf).Type
                                If game.Data.SFTypeObj(tp).Theater = 0 And game.Data.SFObj(sf).Rdn > 0 Then
                                    If game.Data.SFTypeObj(tp).directRange > range Then range = game.Data.SFTypeObj(tp).directRange
                                End If
                            Next
                            If range > 0 Then
                                d = Distance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map, x, y, map, maxDist)
                                If d >= 1 And d <= range And d <= maxDist Then ul.add(u, -1, -1, -1)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return ul
    End Function

    ''' <summary>
    ''' The factor an attack from the sides marked 1 in sides (0 to 5) gets for being concentric,
    ''' 1 for one side. Two sides get rule 132 next to each other, 133 with one side between and
    ''' 134 opposite; three sides rule 134 side by side, 136 evenly spread and 135 otherwise; four,
    ''' five and six sides rules 137, 138 and 139. MixedHQs (attackers from different HQs) halves the
    ''' bonus, except for the AI (AIRules) under rule 993.
    ''' </summary>
    Public Function GetConcentricBonus(ByVal sides As Neighbours, Optional ByVal MixedHQs As Boolean = False, Optional ByVal AIRules As Boolean = False) As Single
        Dim d, n, gap, first, second, runs As Integer
        Dim bonus As Single
        If IsNothing(sides) Then Return 1
        n = 0
        first = -1
        second = -1
        For d = 0 To 5
            If sides.data(d) > 0 Then
                n += 1
                If first = -1 Then
                    first = d
                ElseIf second = -1 Then
                    second = d
                End If
            End If
        Next
        If n < 2 Then Return 1
        bonus = 0
        If n = 2 Then
            gap = second - first
            If gap > 3 Then gap = 6 - gap
            If gap = 1 Then bonus = game.Data.RuleVar(132)
            If gap = 2 Then bonus = game.Data.RuleVar(133)
            If gap = 3 Then bonus = game.Data.RuleVar(134)
        ElseIf n = 3 Then
            ' runs counts the groups of marked sides next to each other around the hex.
            runs = 0
            For d = 0 To 5
                If sides.data(d) > 0 And Not sides.data((d + 5) Mod 6) > 0 Then runs += 1
            Next
            If runs = 1 Then
                bonus = game.Data.RuleVar(134)
            ElseIf runs = 3 Then
                bonus = game.Data.RuleVar(136)
            Else
                bonus = game.Data.RuleVar(135)
            End If
        ElseIf n = 4 Then
            bonus = game.Data.RuleVar(137)
        ElseIf n = 5 Then
            bonus = game.Data.RuleVar(138)
        Else
            bonus = game.Data.RuleVar(139)
        End If
        If MixedHQs And Not (AIRules And game.Data.RuleVar(993) = 1) Then bonus = bonus / 2
        If bonus < 0 Then bonus = 0
        Return 1 + bonus
    End Function

    ''' <summary>
    ''' The concentric factor of the attack being set up: the attackers in EditObj.TempUnitList on
    ''' EditObj.TargetX, TargetY, each on the side of the target it stands on.
    ''' </summary>
    Public Function GetConcentricBonus2() As Single
        Dim sides As New Neighbours
        Dim i, u, k, hq As Integer
        Dim mixed As Boolean
        Dim list As UnitList
        list = game.EditObj.TempUnitList
        If IsNothing(list) Then Return 1
        hq = -2
        mixed = False
        For i = 0 To list.counter
            u = list.unr(i)
            If u > -1 Then
                If game.Data.UnitObj(u).X > -1 Then
                    k = HexFacing(game.EditObj.TargetX, game.EditObj.TargetY, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map)
                    If k >= 1 And k <= 6 Then sides.data(k - 1) = 1
                End If
                If hq = -2 Then
                    hq = game.Data.UnitObj(u).HQ
                ElseIf game.Data.UnitObj(u).HQ <> hq Then
                    mixed = True
                End If
            End If
        Next
        Return GetConcentricBonus(sides, mixed, game.Data.RegimeObj(game.Data.Turn).AI)
    End Function

    ''' <summary>
    ''' The concentric factor a planned attack would get: the units in EditObj.TempUnitList on
    ''' EditObj.TargetX, TargetY. With UseListDirection an entry's data2 (0 to 5) is the side it
    ''' attacks from; otherwise, or when data2 is not a side, the side of its planned hex (TempX,
    ''' TempY) or its current hex. AIRules as in GetConcentricBonus.
    ''' </summary>
    Public Function GetConcentricBonus2Prognosis(Optional ByVal UseListDirection As Boolean = False, Optional ByVal AIRules As Boolean = False) As Single
        Dim sides As New Neighbours
        Dim i, u, k, hq, ux, uy As Integer
        Dim mixed As Boolean
        Dim list As UnitList
        list = game.EditObj.TempUnitList
        If IsNothing(list) Then Return 1
        hq = -2
        mixed = False
        For i = 0 To list.counter
            u = list.unr(i)
            If u > -1 Then
                k = -1
                If UseListDirection And list.data2(i) >= 0 And list.data2(i) <= 5 Then
                    k = list.data2(i) + 1
                Else
                    ux = game.Data.UnitObj(u).X
                    uy = game.Data.UnitObj(u).Y
                    If game.Data.UnitObj(u).TempX > -1 Then
                        ux = game.Data.UnitObj(u).TempX
                        uy = game.Data.UnitObj(u).TempY
                    End If
                    If ux > -1 Then k = HexFacing(game.EditObj.TargetX, game.EditObj.TargetY, 0, ux, uy, game.Data.UnitObj(u).Map)
                End If
                If k >= 1 And k <= 6 Then sides.data(k - 1) = 1
                If hq = -2 Then
                    hq = game.Data.UnitObj(u).HQ
                ElseIf game.Data.UnitObj(u).HQ <> hq Then
                    mixed = True
                End If
            End If
        Next
        Return GetConcentricBonus(sides, mixed, AIRules)
    End Function

    ''' <summary>
    ''' The divisional bonus in percent for the attack being set up on x, y: every attacker in
    ''' EditObj.TempUnitList that attacks together with n other units of its historical unit
    ''' (division) gets divisional bonus steps 1 to n (rules 143 to 146, at most four). The result
    ''' is the average over the attackers weighted by power.
    ''' </summary>
    Public Function GetDivBonusForAttack(ByVal x As Integer, ByVal y As Integer, Optional ByVal map As Integer = 0) As Integer
        Dim i, j, u, his, n, k, bonus, pow As Integer
        Dim tot, totpow As Single
        Dim list As UnitList
        list = game.EditObj.TempUnitList
        If IsNothing(list) Then Return 0
        tot = 0
        totpow = 0
        For i = 0 To list.counter
            u = list.unr(i)
            If u > -1 Then
                pow = GetPowerPtsAbsolute(u, False, True)
                his = game.Data.UnitObj(u).Historical
                bonus = 0
                If his > -1 Then
                    n = 0
                    For j = 0 To list.counter
                        If j <> i And list.unr(j) > -1 And list.unr(j) <> u Then
                            If game.Data.UnitObj(list.unr(j)).Historical = his Then n += 1
                        End If
                    Next
                    If n > 4 Then n = 4
                    For k = 1 To n
                        bonus += CInt(Math.Max(0, game.Data.RuleVar(142 + k)))
                    Next
                End If
                tot += bonus * pow
                totpow += pow
            End If
        Next
        If totpow <= 0 Then Return 0
        Return CInt(tot / totpow)
    End Function

    ''' <summary>
    ''' GetDivBonusForAttack for a planned attack (EditObj.TempUnitList on x, y).
    ''' </summary>
    Public Function GetDivBonusForAttackPrognosis(ByVal x As Integer, ByVal y As Integer) As Integer
        Return GetDivBonusForAttack(x, y, 0)
    End Function

    ''' <summary>
    ''' The divisional bonus in percent the unit will have where it plans to be (TempX, TempY, else
    ''' where it stands): steps 1 to n of rules 143 to 146 for the n other units (at most four) of its
    ''' historical unit planned within one hex of it.
    ''' </summary>
    Public Function GetDivBonusPrognosis(ByVal unr As Integer) As Integer
        Dim u, his, n, k, bonus, ux, uy, ox, oy As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        his = game.Data.UnitObj(unr).Historical
        If his < 0 Then Return 0
        ux = game.Data.UnitObj(unr).X
        uy = game.Data.UnitObj(unr).Y
        If game.Data.UnitObj(unr).TempX > -1 Then
            ux = game.Data.UnitObj(unr).TempX
            uy = game.Data.UnitObj(unr).TempY
        End If
        If ux < 0 Then Return 0
        n = 0
        For u = 0 To game.Data.UnitCounter
            If u <> unr And game.Data.UnitObj(u).Historical = his And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                ox = game.Data.UnitObj(u).X
                oy = game.Data.UnitObj(u).Y
                If game.Data.UnitObj(u).TempX > -1 Then
                    ox = game.Data.UnitObj(u).TempX
                    oy = game.Data.UnitObj(u).TempY
                End If
                If Distance(ux, uy, game.Data.UnitObj(unr).Map, ox, oy, game.Data.UnitObj(u).Map, 2) <= 1 Then n += 1
            End If
        Next
        If n > 4 Then n = 4
        bonus = 0
        For k = 1 To n
            bonus += CInt(Math.Max(0, game.Data.RuleVar(142 + k)))
        Next
        Return bonus
    End Function

#End Region

End Class
