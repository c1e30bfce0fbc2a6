Partial Public Class NewAIClass

    ''' <summary>
    ''' Prepares FindBestStrategy: decides whether the side plays as attacker (AIStance 1 attacker,
    ''' 2 defender, 3 a meeting engagement; with 0 or 3 the side with the largest army attacks) and
    ''' gives every per-plan array of GetStrategyScore its size, so the first scoring finds them
    ''' allocated. CorpsPowerLeft starts at each corps' strength. The scripted AI power on the map
    ''' (TempTroops, which GetStrategyScore_TroopsPlace places each round) is read once here, with
    ''' the area owners GetStrategyScore sets: the owner of each area's centre hex. So are the
    ''' scripted power rewards (RewardPowerOn: the hex's TempPowerAbove and TempPowerMulti) into
    ''' TempPowerAbove, one entry per hex with Id its area, Data1 the power above which corps
    ''' there score and Data2 the score per point of power.
    ''' </summary>
    Public Sub SetFindBestStrategyStuff(ByVal alllog As Boolean)
        Dim i, x, y, area As Integer
        Dim stance As Integer

        Meeting = False
        stance = game.Data.RegimeObj(GetGameDataTurn()).AIStance
        If stance = 1 Then
            Attacker = True
        ElseIf stance = 2 Then
            Attacker = False
        Else
            If stance = 3 Then Meeting = True
            If GetRegime(GetLargestArmy()) = GetGameDataTurn() Then
                Attacker = True
            Else
                Attacker = False
            End If
        End If

        ReDim StrCurSides(AreaCount)
        ReDim StrCounterAttack(AreaCount, AreaCount)
        ReDim StrLandEnemySupply(AreaCount)
        ReDim StrOrigAreaOwner(AreaCount)
        ReDim StrAreaEntrench(AreaCount)
        ReDim StrAreaNegPow(AreaCount)
        StrTempCorpsCounter = 0

        ReDim AreaOwner(AreaCount)
        ReDim AreaCounterPower(AreaCount)
        ReDim AreaCounterDirections(AreaCount, 9)
        ReDim AreaCounterRegime(AreaCount, 9)
        ReDim AreaCounterStep(AreaCount)
        ReDim AreaEnemy(AreaCount)
        ReDim AreaStartEnemy(AreaCount)
        ReDim FriendlySupply(AreaCount)
        ReDim EnemySupply(AreaCount)
        For i = 1 To AreaCount
            AreaOwner(i) = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime
        Next
        GetStrategyScore_Prepare_TroopsPlace()
        TempPowerAbove = New SimpleList
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).TempPowerAbove > 0 Or game.Data.MapObj(0).HexObj(x, y).TempPowerMulti > 0 Then
                    area = AreaMatrixNarrow(x, y)
                    If area < 1 Then area = AreaMatrixWide(x, y)
                    If area > 0 Then TempPowerAbove.AddBlind(area, 0, game.Data.MapObj(0).HexObj(x, y).TempPowerAbove, game.Data.MapObj(0).HexObj(x, y).TempPowerMulti)
                End If
            Next
        Next

        ReDim CorpsAirEffect(GroupCounter)
        ReDim CorpsEntrench(GroupCounter)
        ReDim CorpsLoc(GroupCounter)
        ReDim CorpsTarget(GroupCounter)
        ReDim CorpsMove(GroupCounter)
        ReDim CorpsMoveProgress(GroupCounter)
        ReDim CorpsStance(GroupCounter)
        ReDim CorpsTempStrength(GroupCounter)
        ReDim corpsstartStrength(GroupCounter)
        ReDim CorpsTempAirStrength(GroupCounter)
        ReDim CorpsFirstAreaBattle(GroupCounter)
        ReDim CorpsTopRatio(GroupCounter)
        ReDim CorpsStrategic(GroupCounter)
        ReDim CorpsPowerLeft(GroupCounter)
        For i = 0 To GroupCounter
            CorpsLoc(i) = CorpsStartLoc(i)
            CorpsStance(i) = 2
            CorpsAirEffect(i) = 100
            CorpsPowerLeft(i) = CorpsStrength(i)
        Next

        If alllog Then
            AddLog("SET FIND BEST STRATEGY STUFF")
            If Meeting Then
                AddLog("Meeting engagement. Attacker = " & Str(Attacker))
            Else
                AddLog("Attacker = " & Str(Attacker))
            End If
            AddLog("Areas = " & Str(AreaCount) & ", Corps = " & Str(GroupCounter + 1))
            AddLog("")
        End If
    End Sub

    ''' <summary>
    ''' Splits the areas (1 to AreaCount) into AreaGroupCount groups of neighbouring areas, about
    ''' STRATEGY_MOVEDIVIDER areas each. Seeds are picked far apart; each group then grows one ring
    ''' of bordering areas per pass, and areas without a bordering path join the group of the nearest
    ''' area centre. AreaGroup(0) stays 0. With no areas AreaGroupCount is 0.
    ''' </summary>
    Public Sub SetInitialAreaGroups(ByVal alllog As Boolean)
        Dim a, b, g, n, best, bestdist, dist, mindist As Integer
        Dim grown As Boolean
        Dim oldgroup() As Integer
        Dim seed() As Integer

        ReDim AreaGroup(AreaCount)
        AreaGroupCount = 0
        If AreaCount < 1 Then Exit Sub

        n = CInt(Int((AreaCount + STRATEGY_MOVEDIVIDER - 1) / STRATEGY_MOVEDIVIDER))
        If n < 1 Then n = 1
        If n > AreaCount Then n = AreaCount

        ' Farthest-point seeds: area 1 first, then each time the area whose centre lies farthest
        ' from all seeds so far.
        ReDim seed(n)
        seed(1) = 1
        AreaGroup(1) = 1
        For g = 2 To n
            best = -1
            bestdist = -1
            For a = 1 To AreaCount
                If AreaGroup(a) = 0 Then
                    mindist = 9999
                    For b = 1 To g - 1
                        dist = game.HandyFunctionsObj.Distance(AreaCenter(a).x, AreaCenter(a).y, 0, AreaCenter(seed(b)).x, AreaCenter(seed(b)).y, 0, 9999)
                        If dist < mindist Then mindist = dist
                    Next
                    If mindist > bestdist Then
                        bestdist = mindist
                        best = a
                    End If
                End If
            Next
            If best = -1 Then Exit For
            seed(g) = best
            AreaGroup(best) = g
            AreaGroupCount = g
        Next
        AreaGroupCount = Math.Max(1, AreaGroupCount)

        ' Ring by ring, so that groups grow at the same pace.
        grown = True
        Do While grown
            grown = False
            oldgroup = CType(AreaGroup.Clone(), Integer())
            For a = 1 To AreaCount
                If oldgroup(a) = 0 Then
                    For b = 1 To AreaCount
                        If oldgroup(b) > 0 And AreaBorder(a, b) > 0 And AreaBorder(a, b) < 99 Then
                            AreaGroup(a) = oldgroup(b)
                            grown = True
                            Exit For
                        End If
                    Next
                End If
            Next
        Loop

        For a = 1 To AreaCount
            If AreaGroup(a) = 0 Then
                best = 1
                bestdist = 9999
                For b = 1 To AreaCount
                    If oldgroup(b) > 0 Then
                        dist = game.HandyFunctionsObj.Distance(AreaCenter(a).x, AreaCenter(a).y, 0, AreaCenter(b).x, AreaCenter(b).y, 0, 9999)
                        If dist < bestdist Then
                            bestdist = dist
                            best = oldgroup(b)
                        End If
                    End If
                Next
                AreaGroup(a) = best
            End If
        Next

        If alllog Then
            AddLog("INITIAL AREA GROUPS: " & Str(AreaGroupCount))
            For a = 1 To AreaCount
                AddLog(GetAreaName(a, True) & " => AREAGROUP " & Str(AreaGroup(a)))
            Next
            AddLog("")
        End If
    End Sub

    ''' <summary>
    ''' Roughly halves the area groups: every group joins the unpaired group it shares most area
    ''' borders with, else the unpaired group with the nearest area centre, else the last joined
    ''' pair. Groups are then numbered 1 to the new AreaGroupCount. With more than one group at
    ''' least one pair joins, so repeated calls end at one group.
    ''' </summary>
    Public Sub MergeAreaGroups()
        Dim a, b, g, h, best, bestcount, bestdist, dist, counter As Integer
        Dim bordercount(,) As Integer
        Dim closest(,) As Integer
        Dim newnr() As Integer

        If AreaGroupCount <= 1 Then Exit Sub

        ReDim bordercount(AreaGroupCount, AreaGroupCount)
        ReDim closest(AreaGroupCount, AreaGroupCount)
        For g = 1 To AreaGroupCount
            For h = 1 To AreaGroupCount
                closest(g, h) = 9999
            Next
        Next
        For a = 1 To AreaCount
            For b = 1 To AreaCount
                g = AreaGroup(a)
                h = AreaGroup(b)
                If g > 0 And h > 0 And g <> h Then
                    If AreaBorder(a, b) > 0 And AreaBorder(a, b) < 99 Then bordercount(g, h) += 1
                    dist = game.HandyFunctionsObj.Distance(AreaCenter(a).x, AreaCenter(a).y, 0, AreaCenter(b).x, AreaCenter(b).y, 0, 9999)
                    If dist < closest(g, h) Then closest(g, h) = dist
                End If
            Next
        Next

        ReDim newnr(AreaGroupCount)
        counter = 0
        For g = 1 To AreaGroupCount
            If newnr(g) = 0 Then
                best = -1
                bestcount = 0
                For h = 1 To AreaGroupCount
                    If h <> g And newnr(h) = 0 And bordercount(g, h) > bestcount Then
                        bestcount = bordercount(g, h)
                        best = h
                    End If
                Next
                If best = -1 Then
                    bestdist = 99999
                    For h = 1 To AreaGroupCount
                        If h <> g And newnr(h) = 0 And closest(g, h) < bestdist Then
                            bestdist = closest(g, h)
                            best = h
                        End If
                    Next
                End If
                If best > -1 Then
                    counter += 1
                    newnr(g) = counter
                    newnr(best) = counter
                ElseIf counter > 0 Then
                    newnr(g) = counter
                Else
                    counter += 1
                    newnr(g) = counter
                End If
            End If
        Next

        For a = 1 To AreaCount
            If AreaGroup(a) > 0 Then AreaGroup(a) = newnr(AreaGroup(a))
        Next
        If FullLog Then AddLog("MERGED AREA GROUPS FROM " & Str(AreaGroupCount) & " TO " & Str(counter))
        AreaGroupCount = counter
    End Sub

    ''' <summary>
    ''' Gives the areas of CurrentAreaGroup that the scripted orders of this side's HQs point at
    ''' (historical TempAttack twice, TempDefend once) extra VP of the average VP, and sets
    ''' TempTotVP and TempCurVP, the VP totals of the group that GetStrategyScoreForVP divides by.
    ''' </summary>
    Public Sub SetAreaExtraVP(ByVal alllog As Boolean)
        Dim j, hq, his, area, extra As Integer

        ReDim AreaExtraVP(AreaCount)
        extra = Math.Max(1, AverageVP)
        For j = 0 To GroupCounter
            hq = -1
            If j <= TempGroupHQ.GetUpperBound(0) Then hq = TempGroupHQ(j)
            If hq > -1 Then
                his = game.Data.UnitObj(hq).Historical
                If his > -1 Then
                    If game.Data.HistoricalUnitObj(his).TempAttack > -1 Then
                        area = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(his).TempAttack)
                        If area > 0 AndAlso AreaGroup(area) = CurrentAreaGroup Then AreaExtraVP(area) += extra * 2
                    End If
                    If game.Data.HistoricalUnitObj(his).TempDefend > -1 Then
                        area = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(his).TempDefend)
                        If area > 0 AndAlso AreaGroup(area) = CurrentAreaGroup Then AreaExtraVP(area) += extra
                    End If
                End If
            End If
        Next

        TempTotVP = GetTotalVPonMap(False)
        TempCurVP = GetStartVPonMap(False)

        If alllog Then
            AddLog("AREA EXTRA VP for AREAGROUP " & Str(CurrentAreaGroup))
            For area = 1 To AreaCount
                If AreaExtraVP(area) > 0 Then AddLog(GetAreaName(area, True) & " => EXTRA VP " & Str(AreaExtraVP(area)))
            Next
            AddLog("TOTAL VP = " & Str(TempTotVP) & ", CURRENT VP = " & Str(TempCurVP))
        End If
    End Sub

    ''' <summary>
    ''' Writes the log with the plan of every corps in BestStrategy appended: start area, the five
    ''' step areas with their centre hexes, stance, supporting air group and strategic transfer, to
    ''' logs/FullAILog_[turn]_[name].txt.
    ''' </summary>
    Public Sub WriteLogBestStrategy(ByVal name As String)
        Dim a, i, j, nr, step1 As Integer
        Dim s As String
        Dim fnum As Integer
        Dim mysave As System.IO.StreamWriter

        fnum = game.HandyFunctionsObj.CheckDiskSpace(Left(game.AppPath, InStr(game.AppPath, ":")))
        If fnum > 0 And fnum < 50 Then
            MsgBox("Not of space left to write to disk.")
            Exit Sub
        End If

        mysave = System.IO.File.CreateText(game.AppPath & "logs/FullAILog_" & Str(game.Data.Turn) & "_" & name & ".txt")
        For a = 0 To LogCounter
            mysave.WriteLine(LogTxt(a))
        Next
        mysave.WriteLine("")
        mysave.WriteLine("BEST STRATEGY MOVES")
        If Not IsNothing(BestStrategy) Then
            For j = 0 To GroupCounter
                i = BestStrategy.FindNr(j, -1, -1, -1, -1, -1)
                If i > -1 Then
                    s = GroupName(j) & ": START " & GetAreaName(CorpsStartLoc(j), True)
                    For nr = 1 To 5
                        If nr = 1 Then step1 = BestStrategy.Data1(i)
                        If nr = 2 Then step1 = BestStrategy.Data2(i)
                        If nr = 3 Then step1 = BestStrategy.Data3(i)
                        If nr = 4 Then step1 = BestStrategy.Data4(i)
                        If nr = 5 Then step1 = BestStrategy.Data5(i)
                        s = s & " -> STEP" & Trim(Str(nr)) & " " & GetAreaName(step1, True)
                    Next
                    i = BestStrategy.FindNr(j + 99000, -1, -1, -1, -1, -1)
                    If i > -1 Then s = s & ", STANCE=" & Str(BestStrategy.Data1(i))
                    i = BestStrategy.FindNr(j + 199000, -1, -1, -1, -1, -1)
                    If i > -1 Then
                        If BestStrategy.Data1(i) > -1 And BestStrategy.Data1(i) <= GroupCounter Then s = s & ", AIRFORCE TOO=" & GroupName(BestStrategy.Data1(i))
                    End If
                    If Not IsNothing(CorpsStrategic) Then
                        If j <= CorpsStrategic.GetUpperBound(0) Then
                            If CorpsStrategic(j) Then s = s & ", STRATEGIC"
                        End If
                    End If
                    mysave.WriteLine(s)
                End If
            Next
        End If
        mysave.Close()
    End Sub

    ''' <summary>
    ''' Marks the areas of OpGroup's HQ orders in tArea: 6 attack, 2 defend, 3 follow-up and 1
    ''' fallback (attack over defend over follow-up over fallback where one area has two orders),
    ''' 0 elsewhere. FrontlineArea is 1 on own hexes next to a hostile hex and 2 on hostile hexes next
    ''' to an own hex, EnemyFrontlineArea 1 on those hostile hexes. DistToTArea holds the hex
    ''' distance to the nearest attack or defend hex (0 on them and where none is found),
    ''' DistFromFrontline the distance to the nearest own frontline hex (99 where none is found).
    ''' </summary>
    Public Sub SetTArea()
        Dim x, y, dir, hq, area, w, h, counter, dist As Integer
        Dim att, def, fol, fal As Integer
        Dim nc As Coordinate
        Dim own, hostile As Boolean
        Dim changed As Boolean

        w = game.Data.MapObj(0).MapWidth
        h = game.Data.MapObj(0).MapHeight
        ReDim tArea(w, h)
        ReDim DistToTArea(w, h)
        ReDim FrontlineArea(w, h)
        ReDim EnemyFrontlineArea(w, h)
        ReDim DistFromFrontline(w, h)

        att = -1 : def = -1 : fol = -1 : fal = -1
        hq = GetGroupHQ(OpGroup)
        If hq > -1 Then
            att = game.Data.UnitObj(hq).AIAttack
            def = game.Data.UnitObj(hq).AIDefend
            fol = game.Data.UnitObj(hq).AIFollowup
            fal = game.Data.UnitObj(hq).AIFallback
        End If

        For x = 0 To w
            For y = 0 To h
                area = AreaMatrixNarrow(x, y)
                If area > 0 Then
                    If area = att Then
                        tArea(x, y) = 6
                    ElseIf area = def Then
                        tArea(x, y) = 2
                    ElseIf area = fol Then
                        tArea(x, y) = 3
                    ElseIf area = fal Then
                        tArea(x, y) = 1
                    End If
                End If

                own = (GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn())
                hostile = game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime)
                If own Or hostile Then
                    For dir = 1 To 6
                        nc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                        If nc.onmap Then
                            If own AndAlso game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(nc.x, nc.y).Regime) Then
                                FrontlineArea(x, y) = 1
                                Exit For
                            ElseIf hostile AndAlso GetRegime(game.Data.MapObj(0).HexObj(nc.x, nc.y).Regime) = GetGameDataTurn() Then
                                FrontlineArea(x, y) = 2
                                EnemyFrontlineArea(x, y) = 1
                                Exit For
                            End If
                        End If
                    Next
                End If

                If tArea(x, y) = 2 Or tArea(x, y) = 6 Then
                    DistToTArea(x, y) = 0
                Else
                    DistToTArea(x, y) = -1
                End If
                If FrontlineArea(x, y) = 1 Then
                    DistFromFrontline(x, y) = 0
                Else
                    DistFromFrontline(x, y) = -1
                End If
            Next
        Next

        ' Both distances grow one ring per pass from their seed hexes.
        counter = -1
        changed = True
        Do While changed
            changed = False
            counter += 1
            For x = 0 To w
                For y = 0 To h
                    If DistToTArea(x, y) = counter Or DistFromFrontline(x, y) = counter Then
                        For dir = 1 To 6
                            nc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                            If nc.onmap Then
                                If DistToTArea(x, y) = counter And DistToTArea(nc.x, nc.y) = -1 Then
                                    DistToTArea(nc.x, nc.y) = counter + 1
                                    changed = True
                                End If
                                If DistFromFrontline(x, y) = counter And DistFromFrontline(nc.x, nc.y) = -1 Then
                                    DistFromFrontline(nc.x, nc.y) = counter + 1
                                    changed = True
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop
        For x = 0 To w
            For y = 0 To h
                If DistToTArea(x, y) = -1 Then DistToTArea(x, y) = 0
                If DistFromFrontline(x, y) = -1 Then DistFromFrontline(x, y) = 99
            Next
        Next
    End Sub

    ''' <summary>
    ''' The raw target value of hex (x, y) for OpGroup, before MakeTScoreMatrix spreads half of it
    ''' to the neighbours. For an own move (counter False) the HQ's attack area weighs most (100),
    ''' then defend (75), follow-up (50) and fallback (25); for an enemy counter move (counter True)
    ''' the defend area weighs most (100), then fallback (75), attack (50) and follow-up (25). VP
    ''' (map and AI VP) add 50 per AverageVP up to 200, a location 25, a bridge 10, the group's
    ''' advance axis 15, and for counter moves an own supply line 25. makelog writes the parts.
    ''' </summary>
    Public Function GetTScore2(ByVal x As Integer, ByVal y As Integer, ByVal counter As Boolean, ByVal makelog As Boolean) As Integer
        Dim score, vp, part As Integer

        If x < 0 Or y < 0 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return 0
        score = 0
        part = 0
        If x <= tArea.GetUpperBound(0) And y <= tArea.GetUpperBound(1) Then
            If counter Then
                If tArea(x, y) = 2 Then part = 100
                If tArea(x, y) = 1 Then part = 75
                If tArea(x, y) = 6 Then part = 50
                If tArea(x, y) = 3 Then part = 25
            Else
                If tArea(x, y) = 6 Then part = 100
                If tArea(x, y) = 2 Then part = 75
                If tArea(x, y) = 3 Then part = 50
                If tArea(x, y) = 1 Then part = 25
            End If
        End If
        score += part
        If makelog And part > 0 Then AddLog("tscore <" & Str(x) & "," & Str(y) & "> target area +" & Str(part))

        vp = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
        If vp > 0 Then
            part = Math.Min(200, CInt(50 * vp / Math.Max(1, AverageVP)))
            score += part
            If makelog Then AddLog("tscore <" & Str(x) & "," & Str(y) & "> VP +" & Str(part))
        End If
        If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
            score += 25
            If makelog Then AddLog("tscore <" & Str(x) & "," & Str(y) & "> location +25")
        End If
        If game.HandyFunctionsObj.HasHexBridge(x, y, 0) Then
            score += 10
            If makelog Then AddLog("tscore <" & Str(x) & "," & Str(y) & "> bridge +10")
        End If
        If x <= AdvanceAxisMatrix.GetUpperBound(0) And y <= AdvanceAxisMatrix.GetUpperBound(1) Then
            If AdvanceAxisMatrix(x, y) = 0 Then
                score += 15
                If makelog Then AddLog("tscore <" & Str(x) & "," & Str(y) & "> advance axis +15")
            End If
        End If
        If counter And x <= SupplyMatrix.GetUpperBound(0) And y <= SupplyMatrix.GetUpperBound(1) And x <= SupplyMatrixDistance.GetUpperBound(0) And y <= SupplyMatrixDistance.GetUpperBound(1) Then
            If SupplyMatrix(x, y) > -1 And SupplyMatrixDistance(x, y) = 0 Then
                score += 25
                If makelog Then AddLog("tscore <" & Str(x) & "," & Str(y) & "> supply line +25")
            End If
        End If
        Return score
    End Function

    ''' <summary>
    ''' The target value of hex (x, y) from the matrices MakeTScoreMatrix built: TscoreMatrix for an
    ''' own move, TscoreCounterMatrix for an enemy counter move. With side 0 to 5 the hex is attacked
    ''' across that side: a river there without a bridge cuts the value to three quarters. makelog
    ''' writes the value and the parts of its raw score.
    ''' </summary>
    Public Function GetTscore(ByVal x As Integer, ByVal y As Integer, ByVal side As Integer, ByVal counter As Boolean, ByVal makelog As Boolean) As Integer
        Dim score As Integer

        If x < 0 Or y < 0 Or x > TscoreMatrix.GetUpperBound(0) Or y > TscoreMatrix.GetUpperBound(1) Then Return 0
        If counter Then
            score = TscoreCounterMatrix(x, y)
        Else
            score = TscoreMatrix(x, y)
        End If
        If side > -1 And side < 6 And x <= game.Data.MapObj(0).MapWidth And y <= game.Data.MapObj(0).MapHeight Then
            If game.Data.MapObj(0).HexObj(x, y).RiverType(side) > -1 And game.Data.MapObj(0).HexObj(x, y).Bridge(side) = False Then
                score = CInt(score * 0.75)
            End If
        End If
        If makelog Then
            AddLog("TSCORE <" & Str(x) & "," & Str(y) & "> side " & Str(side) & " = " & Str(score))
            GetTScore2(x, y, counter, True)
        End If
        Return score
    End Function

    ''' <summary>
    ''' Extends the move matrix of slot beyond this turn: from every hex the prediction reached, the
    ''' unit's step costs (MoveApCostPreview3) carry on into hexes without visible enemy units, up
    ''' to three turns of its lowest AP. Those hexes get the summed cost and their came-from; the
    ''' hexes the prediction reached keep its values, and hexes past that range stay 9999.
    ''' </summary>
    Public Sub CompleteMoveMatrix(ByVal slot As Integer)
        Dim unr, limit As Integer

        unr = MoveMatrixUnit(slot)
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        limit = 3 * game.HandyFunctionsObj.GetLowestAp(unr, False)
        If limit < 1 Then Exit Sub
        If limit > 9998 Then limit = 9998
        ExtendSlotMatrix(MoveMatrix, MoveMatrixCameFrom, slot, unr, limit, False)
    End Sub

    ''' <summary>
    ''' Extends the enemy move matrix of slot past the prediction's budget, the way
    ''' CompleteMoveMatrix does for own units, up to the unit's average readiness plus 50, the most
    ''' that the counter-move and counter-attack estimates test against. Hexes holding units hostile
    ''' to that unit cannot be entered. Reads only EnemyMatrix, so it may run before the second
    ''' prediction refills the EditObj buffers.
    ''' </summary>
    Public Sub CompleteEnemyMoveMatrix(ByVal slot As Integer)
        Dim unr, limit As Integer

        unr = EnemyMatrixUnit(slot)
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        limit = game.HandyFunctionsObj.GetAverageRdn(unr) + 50
        If limit > 9998 Then limit = 9998
        ExtendSlotMatrix(EnemyMatrix, EnemyMatrixCameFrom, slot, unr, limit, True)
    End Sub

    ''' <summary>
    ''' The spread of CompleteMoveMatrix (over MoveMatrix) and CompleteEnemyMoveMatrix (over
    ''' EnemyMatrix): from every hex of slot below 9999 unit unr's step costs (MoveApCostPreview3)
    ''' carry on into hexes without units hostile to it (with evenUnseen also those it cannot see)
    ''' up to limit; those hexes get the summed cost and their came-from in cameFrom, and the hexes
    ''' reached before keep their values.
    ''' </summary>
    Private Sub ExtendSlotMatrix(ByVal matrix(,,) As Integer, ByVal cameFrom(,,) As sCoordinate, ByVal slot As Integer, ByVal unr As Integer, ByVal limit As Integer, ByVal evenUnseen As Boolean)
        Dim reg, w, h, x, y, dir, cost, newcost, head, count, size As Integer
        Dim qx() As Integer
        Dim qy() As Integer
        Dim inqueue(,) As Boolean
        Dim reached(,) As Boolean
        Dim nc As Coordinate

        reg = game.Data.UnitObj(unr).Regime
        w = game.Data.MapObj(0).MapWidth
        h = game.Data.MapObj(0).MapHeight
        size = (w + 1) * (h + 1)
        ReDim qx(size)
        ReDim qy(size)
        ReDim inqueue(w, h)
        ReDim reached(w, h)
        head = 0
        count = 0
        For x = 0 To w
            For y = 0 To h
                If matrix(slot, x, y) < 9999 Then
                    reached(x, y) = True
                    qx((head + count) Mod size) = x
                    qy((head + count) Mod size) = y
                    count += 1
                    inqueue(x, y) = True
                End If
            Next
        Next
        Do While count > 0
            x = qx(head)
            y = qy(head)
            head = (head + 1) Mod size
            count -= 1
            inqueue(x, y) = False
            For dir = 1 To 6
                nc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                If nc.onmap Then
                    If reached(nc.x, nc.y) = False Then
                        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(nc.x, nc.y, 0, reg, evenUnseen, False, False) = False Then
                            cost = game.HandyFunctionsObj.MoveApCostPreview3(unr, x, y, 0, nc.x, nc.y, 0, False)
                            If cost < 9999 Then
                                newcost = matrix(slot, x, y) + cost
                                If newcost <= limit And newcost < matrix(slot, nc.x, nc.y) Then
                                    matrix(slot, nc.x, nc.y) = newcost
                                    cameFrom(slot, nc.x, nc.y).x = CShort(x)
                                    cameFrom(slot, nc.x, nc.y).y = CShort(y)
                                    cameFrom(slot, nc.x, nc.y).map = 0
                                    cameFrom(slot, nc.x, nc.y).onmap = True
                                    If inqueue(nc.x, nc.y) = False Then
                                        qx((head + count) Mod size) = nc.x
                                        qy((head + count) Mod size) = nc.y
                                        count += 1
                                        inqueue(nc.x, nc.y) = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Loop
    End Sub

End Class
