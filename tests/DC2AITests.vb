''' <summary>
''' The DC2 AI helpers on the SEScenario war (see CombatTests.vb): the AIMatrix rules, a theater
''' plan, the sand-table AI's save and load, and the SE economic AI and advice.
''' </summary>
Public Class DC2AITests

    ''' <summary>
    ''' The AI object as SandAIClass.Init sets it up (the game's single DC2AIObj), for regime 0.
    ''' </summary>
    Private Function MakeAI(ByVal g As GameClass) As DC2AIClass
        Dim sand As New SandAIClass(False)
        Assert.Same(g.DC2AIObj, sand.ai)
        Return sand.ai
    End Function

    <Fact>
    Public Sub EdgeMatrixMarksTheHexesAroundAnArea()
        Dim g As GameClass = SEScenario.MakeWar(8, 6)
        Dim ai As DC2AIClass = MakeAI(g)
        Dim area As New AIMatrix(ai)
        Dim edge As AIMatrix
        area.Value(3, 3) = 1
        area.Value(3, 4) = 1

        edge = area.DetectAndMakeEdgeMatrix(False)

        ' (3,3) and (3,4) in an odd column: their ring is 3,2 / 4,3 / 4,4 / 4,5 / 3,5 / 2,5 / 2,4 / 2,3.
        Assert.Equal(0, edge.Value(3, 3))
        Assert.Equal(0, edge.Value(3, 4))
        Assert.Equal(1, edge.Value(3, 2))
        Assert.Equal(1, edge.Value(4, 3))
        Assert.Equal(1, edge.Value(4, 5))
        Assert.Equal(1, edge.Value(2, 5))
        Assert.Equal(1, edge.Value(2, 3))
        Assert.Equal(0, edge.Value(4, 2))
        Assert.Equal(0, edge.Value(5, 3))
        Assert.Equal(0, edge.Value(3, 1))
    End Sub

    <Fact>
    Public Sub AveragingSpreadsAValueOverItsNeighbours()
        Dim g As GameClass = SEScenario.MakeWar(8, 6)
        Dim ai As DC2AIClass = MakeAI(g)
        Dim m As New AIMatrix(ai)
        Dim avg As AIMatrix
        m.Value(3, 3) = 70

        avg = m.AverageValuesForAnyRegime(1)

        ' Seven hexes within one of the centre: 70 over 7, plus the quarter rounding.
        Assert.Equal(10, avg.Value(3, 3))
        Assert.Equal(10, avg.Value(4, 3))
        Assert.Equal(10, avg.Value(3, 2))
        Assert.Equal(0, avg.Value(5, 3))
        Assert.Equal(0, avg.Value(3, 5))
    End Sub

    ''' <summary>
    ''' Each wind smoothing step starts from the one before, so two steps carry a value two hexes
    ''' out.
    ''' </summary>
    <Fact>
    Public Sub WindSmoothingSpreadsOneHexFurtherEachStep()
        Dim g As GameClass = SEScenario.MakeWar(8, 6)
        Dim ai As DC2AIClass = MakeAI(g)
        Dim m As New AIMatrix(ai)
        Dim wind As New AIMatrix(ai)
        m.Value(3, 3) = 100

        m = m.AverageValuesWithWindDirection(2, wind, g, False)

        Assert.True(m.Value(5, 3) > 0)
    End Sub

    ''' <summary>
    ''' A theater's matrix starts at its Left and Top on the map: front ids spread only between
    ''' hexes whose map hexes have the same regime.
    ''' </summary>
    <Fact>
    Public Sub FrontIdsStopAtTheRegimeBorderOfATheaterMatrix()
        Dim g As GameClass = SEScenario.MakeWar(12, 8)
        Dim ai As DC2AIClass = MakeAI(g)
        ' Matrix columns 0 to 5 are map columns 4 to 9; North holds map columns 0 to 5.
        Dim area As New AIMatrix(ai, 5, 4, 0, 4)
        area.Value(0, 2) = 7

        area.ExpandUniquesValuesForSameRegime(4, -1, -1)

        Assert.Equal(7, area.Value(1, 2))
        Assert.Equal(0, area.Value(2, 2))
    End Sub

    ''' <summary>
    ''' Fronts under half the standard size (VAR_FRONTLINE_MAX_LENGTH x VAR_FRONTLINE_DEPTH / 2)
    ''' that touch a large front are dropped; a small front standing alone stays.
    ''' </summary>
    <Fact>
    Public Sub SmallFrontNextToALargeOneIsRemoved()
        Dim g As GameClass = SEScenario.MakeWar(12, 8)
        Dim ai As DC2AIClass = MakeAI(g)
        Dim fronts As New AIMatrix(ai)
        Dim x, y As Integer
        For x = 0 To 3
            For y = 0 To 4
                fronts.Value(x, y) = 1
            Next
        Next
        fronts.Value(4, 0) = 2
        fronts.Value(4, 1) = 2
        fronts.Value(10, 7) = 3

        fronts.RemoveSmallestRegularFronts()

        Assert.Equal(1, fronts.Value(0, 0))
        Assert.Equal(1, fronts.Value(3, 4))
        Assert.Equal(0, fronts.Value(4, 0))
        Assert.Equal(0, fronts.Value(4, 1))
        Assert.Equal(3, fronts.Value(10, 7))
    End Sub

    ''' <summary>
    ''' A front heading for a target (FrontType 10): the strategic plan moves each unit, as far as
    ''' its action points reach, to the hex nearest the target, and ImplementMoveList carries the
    ''' unit's strength there.
    ''' </summary>
    <Fact>
    Public Sub StrategicPlanMovesTheUnitTowardsItsTarget()
        Dim g As GameClass = SEScenario.MakeWar(10, 4)
        Dim ai As DC2AIClass
        Dim front As AIFront
        Dim th As AITheater
        Dim unr, i, power As Integer
        For i = 0 To 99
            g.Data.LandscapeTypeObj(0).MoveCost(i) = 30
        Next
        g.Data.SFTypeObj(0).PowerPts = 5
        unr = SEScenario.AddTroops(g, 0, 0, 1, 0, 4)
        g.Data.RegimeObj(0).AI = True
        ai = MakeAI(g)
        ai.SetTemp()
        ai.frontMatrix = New AIMatrix(ai)
        front = New AIFront(ai, 10)
        front.FrontID = 7
        front.targetX = 4
        front.targetY = 1
        front.AddUnit(unr)
        ai.frontList.AddFront(front, False)

        th = New AITheater(ai, front, ai.frontList)
        th.InitializeStrategic()
        th.SetStrategicMove()

        Assert.Equal(0, th.MoveList.Counter)
        Assert.Equal(g.Data.UnitObj(unr).AIid, th.MoveList.Move(0).UnitAIid)
        Assert.Equal(1, g.HandyFunctionsObj.Distance(th.MoveList.Move(0).MoveTo.x, th.MoveList.Move(0).MoveTo.y, 0, 4, 1))
        Assert.True(th.MoveList.Move(0).MoveTo.x <= 3)

        ai.SetTroopsAndAPMatrix(th.allTroops, th.troopsMove, th.Width, th.Height, th.Left, th.Top, Nothing, -1, True, True, Nothing, -1, False)
        power = th.allTroops.Value(0, 1)
        Assert.True(power > 0)
        th.ImplementMoveList()
        Assert.Equal(0, th.allTroops.Value(0, 1))
        Assert.Equal(power, th.allTroops.Value(th.MoveList.Move(0).MoveTo.x, th.MoveList.Move(0).MoveTo.y))
    End Sub

    ''' <summary>
    ''' The military plan of an attacking front as the AI turn sets it up: the sand table builds the
    ''' fronts from the HQs (AutoSetup, PrepareExecuteDelegate), the strategic AI is in place, and
    ''' the front's theater (Initialize, SetAttackMove) attacks the enemy unit facing it; applying
    ''' the plan (ImplementMoveList) takes that hex.
    ''' </summary>
    <Fact>
    Public Sub AttackingFrontAttacksTheEnemyFacingIt()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim sand As SandAIClass
        Dim strat As Shadow_Strategic_AI
        Dim front As AIFront = Nothing
        Dim th As AITheater
        Dim hq, unr, i, tx, ty As Integer
        ' Sand areas are keyed by HQ unit number, 0 meaning none: the HQs must not be unit 0.
        SEScenario.AddTroops(g, 1, 9, 5, 0, 1)
        ' Two corps HQs, each with a strong unit on the line facing a weak enemy.
        For i = 0 To 1
            hq = SEScenario.AddTroops(g, 0, 2, 1 + 3 * i, 0, 1)
            g.Data.UnitObj(hq).IsHQ = True
            g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Type = 5
            unr = SEScenario.AddTroops(g, 0, 4, 1 + 3 * i, 0, 12)
            g.Data.UnitObj(unr).HQ = hq
            SEScenario.AddTroops(g, 1, 5, 1 + 3 * i, 0, 1)
        Next
        g.Data.SFTypeObj(0).PowerPts = 5
        g.Data.SFTypeObj(0).AttackPower(0) = 30
        g.Data.SFTypeObj(0).HitPoints(0) = 30
        For i = 0 To 99
            g.Data.LandscapeTypeObj(0).MoveCost(i) = 30
        Next
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        g.Data.AddLoc(1, 2, 0)
        g.Data.MapObj(0).HexObj(1, 2).Location = 0
        g.Data.RegimeObj(0).AI = True
        g.HandyFunctionsObj.RedimTempValue(9999)
        sand = New SandAIClass(False)
        sand.AutoSetup(5)
        sand.PrepareExecuteDelegate(True)
        strat = New Shadow_Strategic_AI(sand.ai)
        strat.GetSHQgroupsAndStagesAndOobAndSHQchanges()
        For i = sand.ai.frontList.Counter To 0 Step -1
            If sand.ai.frontList.Front(i).FrontType = 1 And sand.ai.frontList.Front(i).Stance = 3 Then front = sand.ai.frontList.Front(i)
        Next
        Assert.NotNull(front)
        unr = g.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(0))
        tx = 5
        ty = g.Data.UnitObj(unr).Y

        th = New AITheater(sand.ai, front, sand.ai.frontList)
        th.Initialize(1)
        th.MoveList = th.SetAttackMove(New PassHexList, New PassHexList, New PassHexList, 100)

        Assert.True(th.MoveList.Counter > -1)
        Assert.Equal(g.Data.UnitObj(unr).AIid, th.MoveList.Move(0).UnitAIid)
        Assert.Equal(tx, th.MoveList.Move(0).AttackOn.x)
        Assert.Equal(ty, th.MoveList.Move(0).AttackOn.y)
        Assert.Equal(2, th.Owner.Value(th.GetMatrixX(tx), ty - th.Top))
        th.ImplementMoveList()
        Assert.Equal(1, th.Owner.Value(th.GetMatrixX(tx), ty - th.Top))
    End Sub

    ''' <summary>
    ''' Scoring a front's plan (SetScore, as the AI turn scores the front standing still) counts an
    ''' own hex next to a far stronger enemy stack as lost while it scores, but leaves the theater's
    ''' owners as they were for the plans that follow: here the unit on the supply city, which all
    ''' supply routes pass, faces a stack twelve times its size.
    ''' </summary>
    <Fact>
    Public Sub ScoringAPlanLeavesTheOwners()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim sand As SandAIClass
        Dim front As AIFront = Nothing
        Dim th As AITheater
        Dim owners As AIMatrix
        Dim hq, unr, i, x, y As Integer
        ' Sand areas are keyed by HQ unit number, 0 meaning none: the HQ must not be unit 0.
        SEScenario.AddTroops(g, 1, 9, 5, 0, 1)
        hq = SEScenario.AddTroops(g, 0, 2, 1, 0, 1)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Type = 5
        unr = SEScenario.AddTroops(g, 0, 4, 1, 0, 1)
        g.Data.UnitObj(unr).HQ = hq
        SEScenario.AddTroops(g, 1, 5, 1, 0, 12)
        g.Data.SFTypeObj(0).PowerPts = 5
        For i = 0 To 99
            g.Data.LandscapeTypeObj(0).MoveCost(i) = 30
        Next
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        g.Data.AddLoc(4, 1, 0)
        g.Data.MapObj(0).HexObj(4, 1).Location = 0
        g.Data.RegimeObj(0).AI = True
        g.HandyFunctionsObj.RedimTempValue(9999)
        sand = New SandAIClass(False)
        sand.AutoSetup(5)
        sand.PrepareExecuteDelegate(True)
        For i = sand.ai.frontList.Counter To 0 Step -1
            If sand.ai.frontList.Front(i).FrontType = 1 Then front = sand.ai.frontList.Front(i)
        Next
        Assert.NotNull(front)
        th = New AITheater(sand.ai, front, sand.ai.frontList)
        th.Initialize(1)
        owners = th.Owner.Clone
        Assert.Equal(1, owners.Value(th.GetMatrixX(4), 1 - th.Top))

        th.SetScore(False, False, -2)

        For x = 0 To th.Width
            For y = 0 To th.Height
                Assert.True(owners.Value(x, y) = th.Owner.Value(x, y), th.GetRealX(x) & "," & (y + th.Top) & " went from " & owners.Value(x, y) & " to " & th.Owner.Value(x, y))
            Next
        Next
    End Sub

    ''' <summary>
    ''' A regime's sand-table AI, set up from its HQ (AutoSetup, then PrepareExecuteDelegate as
    ''' the AI turn does), goes into the saved game with the regime and comes back the same
    ''' (DataClass.serialize / deserialize, the BinaryFormatter round trip of a save).
    ''' </summary>
    <Fact>
    Public Sub SandTableSurvivesSaveAndLoad()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim sand As SandAIClass
        Dim file As String = Path.Combine(Path.GetTempPath(), "tcombat_sand_" & Guid.NewGuid().ToString("N") & ".se1")
        Dim loaded As DataClass
        Dim hq, unr, i As Integer
        ' Sand areas are keyed by HQ unit number, 0 meaning none: the HQs must not be unit 0.
        SEScenario.AddTroops(g, 1, 9, 5, 0, 1)
        ' Two corps HQs side by side, each with a unit on the line, facing the enemy.
        For i = 0 To 1
            hq = SEScenario.AddTroops(g, 0, 2, 1 + 3 * i, 0, 1)
            g.Data.UnitObj(hq).IsHQ = True
            g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Type = 5
            unr = SEScenario.AddTroops(g, 0, 4, 1 + 3 * i, 0, 4)
            g.Data.UnitObj(unr).HQ = hq
            SEScenario.AddTroops(g, 1, 6, 1 + 3 * i, 0, 4)
        Next
        g.Data.RegimeObj(0).AI = True
        sand = New SandAIClass(False)
        sand.AutoSetup(5)
        sand.PrepareExecuteDelegate(False)
        g.Data.RegimeObj(0).sandAI = sand
        Assert.True(sand.sandState.sandAreaCounter > -1)
        Assert.True(sand.sandState.sandAreaMatrix.Value(4, 1) > 0)

        g.Data.serialize(file)
        loaded = DataClass.deserialize(file)
        System.IO.File.Delete(file)

        Assert.True(loaded.RegimeObj(0).sandAI.active)
        Assert.Equal(sand.sandState.sandAreaCounter, loaded.RegimeObj(0).sandAI.sandState.sandAreaCounter)
        Assert.Equal(sand.sandState.sandArea(0).id, loaded.RegimeObj(0).sandAI.sandState.sandArea(0).id)
        Assert.Equal(sand.sandState.sandArea(0).unitCounter, loaded.RegimeObj(0).sandAI.sandState.sandArea(0).unitCounter)
        Assert.Equal(sand.sandState.sandAreaMatrix.Value(4, 1), loaded.RegimeObj(0).sandAI.sandState.sandAreaMatrix.Value(4, 1))
        Assert.Equal(sand.subFrontState.sandAreaCounter, loaded.RegimeObj(0).sandAI.subFrontState.sandAreaCounter)
    End Sub

    ''' <summary>
    ''' Regime 0 holds zone 1 (its hexes carry the Zones hex variable), whose capital location on
    ''' (2,2) is the seat of an SHQ (historical type 8) with a unit under it. Returns the SHQ unit.
    ''' </summary>
    Private Function MakeZone(ByVal g As GameClass) As Integer
        Dim shq, unr, x, y, lv, regId As Integer
        g.Data.AddLibVar(0)
        g.Data.LibVarObj(0).name = "Zones"
        g.Data.LibVarObj(0).type = NewEnums.LibVarType.Hex
        lv = 0
        For x = 0 To 3
            For y = 0 To g.Data.MapObj(0).MapHeight
                g.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(lv, 1)
            Next
        Next
        g.Data.AddLocType()
        g.Data.AddLoc(2, 2, 0)
        g.Data.MapObj(0).HexObj(2, 2).Location = 0
        SEScenario.AddTroops(g, 1, 9, 5, 0, 1)
        shq = SEScenario.AddTroops(g, 0, 2, 2, 0, 1)
        g.Data.UnitObj(shq).IsHQ = True
        g.Data.UnitObj(shq).Name = "First SHQ"
        g.Data.HistoricalUnitObj(g.Data.UnitObj(shq).Historical).Type = 8
        g.Data.HistoricalUnitObj(g.Data.UnitObj(shq).Historical).Name = "First SHQ"
        g.Data.LocObj(0).HQ = shq
        unr = SEScenario.AddTroops(g, 0, 3, 2, 0, 5)
        g.Data.UnitObj(unr).HQ = shq
        regId = g.Data.RegimeObj(0).id
        SEScenario.List(g, 123).AddRowWithData("1", "Capital Zone", "", "", "", "", g.Data.LocObj(0).ID.ToString, "", regId.ToString)
        SEScenario.List(g, 160).AddRowWithData("1", "pop", "500")
        SEScenario.List(g, 160).AddRowWithData("1", "workers", "200")
        SEScenario.List(g, 160).AddRowWithData("1", "freeFolk", "300")
        Return shq
    End Function

    ''' <summary>
    ''' An AI regime's turn in the game loop (UseAI 2): after its events the SE AI runs its
    ''' strategy and the economy of its SHQ (Run1, Run2), which leaves the SHQ's pool targets in the
    ''' regime keys (SE_Data 210).
    ''' </summary>
    <Fact>
    Public Sub AiTurnRunsTheEconomyOfItsShq()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim shq As Integer = MakeZone(g)
        Dim shqId As Integer = g.Data.HistoricalUnitObj(g.Data.UnitObj(shq).Historical).ID
        Dim keys As StringListClass = SEScenario.List(g, 210)
        Dim scr As GameLoopScreenClass2
        g.Data.UseAI = 2
        g.Data.RegimeObj(0).AI = True
        g.Data.InTurn = False
        g.HandyFunctionsObj.RedimTempValue(9999)
        scr = New GameLoopScreenClass2(g, g.FormRef, True)

        scr.HandleTimer()

        Assert.True(g.Data.InTurn)
        Assert.Same(g.DC2AIObj.se1ai.ai, g.DC2AIObj)
        Assert.Equal(0, g.DC2AIObj.se1ai.ShqList.Counter)
        Assert.Equal(shqId, g.DC2AIObj.se1ai.ShqList.Id(0))
        Assert.True(Val(keys.GetData2(0, g.Data.RegimeObj(0).id, 1, "aiShq" & shqId & "_food", 2)) > 0, "no food target")
        Assert.True(Val(keys.GetData2(0, g.Data.RegimeObj(0).id, 1, "aiShq" & shqId & "_water", 2)) > 0, "no water target")
    End Sub

    ''' <summary>
    ''' The economy of an SHQ runs on when a unit under it holds a troop type that has no
    ''' reinforcement type.
    ''' </summary>
    <Fact>
    Public Sub AiEconomyRunsWithTroopsThatHaveNoReinforcementType()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim shq As Integer = MakeZone(g)
        Dim shqId As Integer = g.Data.HistoricalUnitObj(g.Data.UnitObj(shq).Historical).ID
        Dim scr As GameLoopScreenClass2
        Dim sf As Integer
        g.Data.AddSFType()
        g.Data.SFTypeObj(1).Name = "Wagons"
        sf = g.Data.AddSF(g.Data.UnitCounter)
        g.Data.SFObj(sf).Type = 1
        g.Data.SFObj(sf).Qty = 2
        g.Data.UseAI = 2
        g.Data.RegimeObj(0).AI = True
        g.Data.InTurn = False
        g.HandyFunctionsObj.RedimTempValue(9999)
        scr = New GameLoopScreenClass2(g, g.FormRef, True)

        scr.HandleTimer()

        Assert.True(Val(SEScenario.List(g, 210).GetData2(0, g.Data.RegimeObj(0).id, 1, "aiShq" & shqId & "_food", 2)) > 0, "no food target")
    End Sub

    ''' <summary>
    ''' The economy of an SHQ runs on when a unit under it has no historical unit.
    ''' </summary>
    <Fact>
    Public Sub AiEconomyRunsWithAUnitThatHasNoHistorical()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim shq As Integer = MakeZone(g)
        Dim shqId As Integer = g.Data.HistoricalUnitObj(g.Data.UnitObj(shq).Historical).ID
        Dim scr As GameLoopScreenClass2
        Dim unr As Integer = SEScenario.AddTroops(g, 0, 3, 3, 0, 5)
        g.Data.UnitObj(unr).HQ = shq
        g.Data.UnitObj(unr).Historical = -1
        g.Data.UseAI = 2
        g.Data.RegimeObj(0).AI = True
        g.Data.InTurn = False
        g.HandyFunctionsObj.RedimTempValue(9999)
        scr = New GameLoopScreenClass2(g, g.FormRef, True)

        scr.HandleTimer()

        Assert.True(Val(SEScenario.List(g, 210).GetData2(0, g.Data.RegimeObj(0).id, 1, "aiShq" & shqId & "_food", 2)) > 0, "no food target")
    End Sub

    ''' <summary>
    ''' The war success percentage (SE_Data 292) is the regime's average size over the earlier rounds
    ''' against its size last round: 120 hexes on average, now 100, give 120.
    ''' </summary>
    <Fact>
    Public Sub WarSuccessComparesTheAverageSizeWithTheLastRound()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim sizes As StringListClass = SEScenario.List(g, 292)
        Dim eco As Shadow_Economic_AI
        g.Data.Round = 5
        sizes.AddRowWithData("National", "0", "SizeHex", "2", "110")
        sizes.AddRowWithData("National", "0", "SizeHex", "3", "130")
        sizes.AddRowWithData("National", "0", "SizeHex", "4", "100")
        g.DC2AIObj = New DC2AIClass(g)
        eco = New Shadow_Economic_AI(g.DC2AIObj, New Shadow_Strategic_AI(g.DC2AIObj))

        Assert.Equal(120, eco.GetWarSuccesPercentage())
    End Sub

    ''' <summary>
    ''' Advice for a human regime at the start of its first round: the welcome advice in the
    ''' advisor list (SE_Data 502) and a news page on its SHQ (SE_Present 79), made with the
    ''' strategic and economic AI's view of the regime.
    ''' </summary>
    <Fact>
    Public Sub AdviceForAHumanRegime()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim shq As Integer = MakeZone(g)
        Dim advice As StringListClass = SEScenario.List(g, 502)
        Dim news As StringListClass = SEScenario.List(g, 79, "SE_Present")
        g.DC2AIObj = New DC2AIClass(g)
        g.EditObj.showAdvice = True
        g.HandyFunctionsObj.RedimTempValue(9999)

        g.EventRelatedObj.Helper_Advice()

        Assert.Equal(0, advice.Length)
        Assert.Equal("54", advice.Data(0, 0))
        Assert.Equal("Welcome in Command!", advice.Data(0, 5))
        Assert.Equal(0, news.Length)
        Assert.Equal("First SHQ news", news.Data(0, 4))
    End Sub

    ''' <summary>
    ''' The economic AI's zone step (SplitZones, as Run2 calls it after GetSHQgroupsAndStages, with a
    ''' designer value of 98): zone 2, a column whose city lies far down on (4,6), borders zone 1 of
    ''' the SHQ; (4,0) is three hexes from zone 1's city and six from its own, so the sweep for zone
    ''' 1 logs " - Added 4,0 to Zone." and the hex carries zone 1 in its Zones hex variable; the sweep
    ''' for zone 2 likewise adds (3,6), next to its city, to zone 2.
    ''' </summary>
    <Fact>
    Public Sub ZoneSweepMovesTheHexItAddsIntoTheZone()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim shq As Integer = MakeZone(g)
        Dim zones As Integer = g.Data.FindLibVar("Zones", "SE_Data")
        Dim eco As Shadow_Economic_AI
        Dim y As Integer
        For y = 0 To 6
            g.Data.MapObj(0).HexObj(4, y).SetHexLibVarValue(zones, 2)
        Next
        g.Data.AddLoc(4, 6, 0)
        g.Data.MapObj(0).HexObj(4, 6).Location = 1
        g.Data.LocObj(1).HQ = shq
        SEScenario.List(g, 123).AddRowWithData("2", "Far Zone", "", "", "", "", g.Data.LocObj(1).ID.ToString, "", g.Data.RegimeObj(0).id.ToString)
        g.Data.Designer = "98"
        g.DC2AIObj = New DC2AIClass(g)
        eco = New Shadow_Economic_AI(g.DC2AIObj, New Shadow_Strategic_AI(g.DC2AIObj))

        eco.GetSHQgroupsAndStages()
        eco.SplitZones(0)

        Assert.Equal(1, g.Data.MapObj(0).HexObj(4, 0).GetHexLibVarValue(zones))
        Assert.Equal(2, g.Data.MapObj(0).HexObj(3, 6).GetHexLibVarValue(zones))
    End Sub

    ''' <summary>
    ''' A strategic transfer up a column (InitAI's InitStrategicTransfers, then
    ''' ExecuteStrategicTransfers): AiTests' front in round 2, so the second HQ of regime 1, at
    ''' (8, 9), gets a group of its own, with a road running up column 8 to HQ 2 at (8, 4), the
    ''' centre of the area that group is to defend, and roads slow enough (cost 100) that five
    ''' hexes count as far. HQ 2's land capacity carries it there, though it stands in the same
    ''' column as its target.
    ''' </summary>
    <Fact>
    Public Sub StrategicTransferCarriesAnHqUpItsColumn()
        Dim g As GameClass = TurnTests.MakeScenario()
        Dim d As DataClass = g.Data
        Dim a, x, y, u, hq As Integer

        For a = 0 To 3
            d.AddArea()
            d.AreaObj(a).Slot = 0
            d.AreaObj(a).Code = a + 1
        Next
        For x = 0 To 9
            For y = 0 To 9
                d.MapObj(0).HexObj(x, y).AreaCode(0) = 1 + CInt(Int(x / 2.5))
            Next
        Next
        For x = 0 To 8
            d.MapObj(0).HexObj(x, 4).RoadType(g.HandyFunctionsObj.HexFacing(x, 4, 0, x + 1, 4, 0) - 1) = 0
            d.MapObj(0).HexObj(x + 1, 4).RoadType(g.HandyFunctionsObj.HexFacing(x + 1, 4, 0, x, 4, 0) - 1) = 0
        Next
        For y = 4 To 8
            d.MapObj(0).HexObj(8, y).RoadType(g.HandyFunctionsObj.HexFacing(8, y, 0, 8, y + 1, 0) - 1) = 0
            d.MapObj(0).HexObj(8, y + 1).RoadType(g.HandyFunctionsObj.HexFacing(8, y + 1, 0, 8, y, 0) - 1) = 0
        Next
        For x = 0 To 19
            d.RoadTypeObj(0).MoveCostOverrule(x) = 100
        Next
        d.MapObj(0).HexObj(1, 4).VP = 10
        d.MapObj(0).HexObj(8, 4).VP = 10
        For y = 3 To 5 Step 2
            u = SEScenario.AddTroops(g, 1, 7, y, 0, 10)
            d.UnitObj(u).HQ = 2
        Next
        hq = SEScenario.AddTroops(g, 1, 8, 9, 0, 10)
        d.UnitObj(hq).IsHQ = True
        d.UnitObj(2).LandCap = 100000
        d.Turn = 1
        d.Round = 2
        IO.Directory.CreateDirectory(g.AppPath & "logs")
        g.AIRunning = True
        ReDim g.NewAIObj.LogTxt(1000)

        g.NewAIObj.InitAI()
        Assert.Equal(8, d.UnitObj(hq).FinalX)
        Assert.Equal(4, d.UnitObj(hq).FinalY)
        Assert.True(d.UnitObj(hq).TempStrategic)
        g.NewAIObj.OpGroup = 0
        g.NewAIObj.ExecuteStrategicTransfers(False)
        Assert.Equal(8, d.UnitObj(hq).X)
        Assert.Equal(4, d.UnitObj(hq).Y)
    End Sub

    ''' <summary>
    ''' Free roads (DoFreeRoads, in a round whose roll gives them) for an asset of the SHQ's zone on
    ''' 4,4: one road is laid to it and the step ends.
    ''' </summary>
    <Fact>
    Public Sub FreeRoadsEndAfterTheRoadToAnAsset()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim shq As Integer = MakeZone(g)
        Dim eco As Shadow_Economic_AI
        Dim t As System.Threading.Thread
        Dim i As Integer
        Dim road As Boolean
        For i = 0 To 99
            g.Data.LandscapeTypeObj(0).MoveCost(i) = 10
        Next
        ' SE_Data 148: zone, asset type, count, x, y.
        SEScenario.List(g, 148).AddRowWithData("1", "1", "1", "4", "4")
        g.DC2AIObj = New DC2AIClass(g)
        eco = New Shadow_Economic_AI(g.DC2AIObj, New Shadow_Strategic_AI(g.DC2AIObj))
        eco.shqUnitNr = shq
        eco.shqName = "SHQ"
        ' The first roll of this seed is 77: roads are given this round.
        DrawMod.RandyNumber = New Random(2)

        t = New System.Threading.Thread(Sub() eco.DoFreeRoads(eco.shqName))
        t.IsBackground = True
        t.Start()

        Assert.True(t.Join(20000), "free roads did not end")
        For i = 0 To 5
            If g.Data.MapObj(0).HexObj(4, 4).RoadType(i) > -1 Then road = True
        Next
        Assert.True(road, "no road to 4,4")
    End Sub

    ''' <summary>
    ''' The road cleanup (CleanUpRoads) passes over an asset of the SHQ's zone that has no hex (-1,-1)
    ''' and clears the road that leads nowhere between 0,5 and 1,5.
    ''' </summary>
    <Fact>
    Public Sub RoadCleanupPassesAnAssetWithoutAHex()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim eco As Shadow_Economic_AI
        Dim side As Integer
        MakeZone(g)
        SEScenario.List(g, 148).AddRowWithData("1", "1", "1", "-1", "-1")
        side = g.HandyFunctionsObj.HexFacing(0, 5, 0, 1, 5, 0) - 1
        g.Data.MapObj(0).HexObj(0, 5).RoadType(side) = 0
        g.DC2AIObj = New DC2AIClass(g)
        eco = New Shadow_Economic_AI(g.DC2AIObj, New Shadow_Strategic_AI(g.DC2AIObj))
        eco.GetSHQgroupsAndStages()

        eco.CleanUpRoads("ForAllSHQ")

        Assert.Equal(-1, g.Data.MapObj(0).HexObj(0, 5).RoadType(side))
    End Sub

    ''' <summary>
    ''' A trade pass with the navy on (setup row 61, so 1000 credits are held back for contracts):
    ''' the order of battle pool asks for 50 metal, which the zone's trader sells at 100 per 100
    ''' units, and nothing is sold after. The regime pays 50 of its 3000 credits and keeps the rest,
    ''' the held-back 1000 included.
    ''' </summary>
    <Fact>
    Public Sub TradeWithContractsKeepsTheHeldBackCreditsAfterABuy()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim shq As Integer = MakeZone(g)
        Dim regId As Integer = g.Data.RegimeObj(0).id
        Dim eco As Shadow_Economic_AI
        Dim j As Integer
        g.AddDLC(2)
        SEScenario.List(g, 156).AddRowWithData("61", "", "1")
        SEScenario.List(g, 210).AddRowWithData(regId.ToString, "credits", "3000")
        SEScenario.List(g, 252, "SE_Trade").AddRowWithData("1", "0")
        SEScenario.List(g, 253, "SE_Trade").AddRowWithData("1", "1")
        SEScenario.List(g, 254, "SE_Trade").AddRowWithData("1", "2", "", "400", "100")
        g.DC2AIObj = New DC2AIClass(g)
        eco = New Shadow_Economic_AI(g.DC2AIObj, New Shadow_Strategic_AI(g.DC2AIObj))
        eco.shqUnitNr = shq
        eco.shqName = "SHQ"
        eco.zoneList = New SimpleList
        eco.zoneList.Add(1, 1)
        For j = 1 To eco.poolCounter
            eco.poolRequest(j) = New SimpleList
            eco.poolItems(j) = New SimpleList
        Next
        eco.poolPreferedOob(7) = 1
        eco.poolImportance(7) = 100
        eco.poolRequest(7).Add(CInt(Item.Metal), 50)

        eco.ExecuteTrade(eco.shqName)

        Assert.Equal(50, g.Data.UnitObj(shq).items.list.FindWeight(CInt(Item.Metal)))
        Assert.Equal("2950", SEScenario.List(g, 210).GetData2(0, regId, 1, "credits", 2))
    End Sub

    ''' <summary>
    ''' A trade pass whose zone's trader sells water and fuel at 70 per 100 units: a price between
    ''' 60 and 90 buys 80 percent of a water need of 100 and 60 percent of a fuel need of 100, not
    ''' the 10 and 2 percent meant for the dearest.
    ''' </summary>
    <Fact>
    Public Sub WaterAndFuelAtAModeratePriceBuyMostOfTheNeed()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim shq As Integer = MakeZone(g)
        Dim eco As Shadow_Economic_AI
        SEScenario.List(g, 210).AddRowWithData(g.Data.RegimeObj(0).id.ToString, "credits", "3000")
        SEScenario.List(g, 252, "SE_Trade").AddRowWithData("1", "0")
        SEScenario.List(g, 253, "SE_Trade").AddRowWithData("1", "1")
        SEScenario.List(g, 254, "SE_Trade").AddRowWithData("1", CInt(Item.Water).ToString, "", "400", "70")
        SEScenario.List(g, 254, "SE_Trade").AddRowWithData("1", CInt(Item.Oil).ToString, "", "400", "70")
        g.DC2AIObj = New DC2AIClass(g)
        eco = New Shadow_Economic_AI(g.DC2AIObj, New Shadow_Strategic_AI(g.DC2AIObj))
        eco.shqUnitNr = shq
        eco.shqName = "SHQ"
        eco.zoneList = New SimpleList
        eco.zoneList.Add(1, 1)
        eco.itemNeed(CInt(Item.Water)) = 100
        eco.itemNeed(CInt(Item.Oil)) = 100

        eco.ExecuteTrade(eco.shqName)

        Assert.Equal(80, g.Data.UnitObj(shq).items.list.FindWeight(CInt(Item.Water)))
        Assert.Equal(60, g.Data.UnitObj(shq).items.list.FindWeight(CInt(Item.Oil)))
    End Sub

End Class
