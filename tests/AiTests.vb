''' <summary>
''' The classic AI (NewAIClass, with UseAI 1) on TurnTests' scenario, in regime 1's turn.
''' </summary>
Public Class AiTests

    ''' <summary>
    ''' TurnTests.MakeScenario in regime 1's turn, made a front: map areas in bands of columns
    ''' (x 0-2, 3-4, 5-7, 8-9), a road along row 4, VP 10 in each city and two more infantry
    ''' under regime 1's HQ, at (7, 3) and (7, 5). The game folder has its logs folder, which
    ''' the AI writes to.
    ''' </summary>
    Private Shared Function MakeFront() As GameClass
        Dim g As GameClass = TurnTests.MakeScenario()
        Dim d As DataClass = g.Data
        Dim a, x, y, u As Integer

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
        d.MapObj(0).HexObj(1, 4).VP = 10
        d.MapObj(0).HexObj(8, 4).VP = 10
        For y = 3 To 5 Step 2
            u = SEScenario.AddTroops(g, 1, 7, y, 0, 10)
            d.UnitObj(u).HQ = 2
        Next
        d.Turn = 1
        IO.Directory.CreateDirectory(g.AppPath & "logs")
        Return g
    End Function

    ''' <summary>
    ''' InitAI as GameLoopScreenClass2's AI thread starts it (AIRunning set, the log dimensioned).
    ''' </summary>
    Private Shared Sub InitAI(ByVal g As GameClass)
        g.AIRunning = True
        ReDim g.NewAIObj.LogTxt(1000)
        g.NewAIObj.InitAI()
    End Sub

    ''' <summary>
    ''' One AI turn (InitAI, ExecuteAI, CloseAI): regime 1, three times as strong, plans for the
    ''' enemy city and its three infantry units end their turn nearer to it.
    ''' </summary>
    <Fact>
    Public Sub AiTurnMovesTheUnitsTowardTheEnemy()
        Dim g As GameClass = MakeFront()
        Dim u As Integer

        InitAI(g)
        Assert.Equal(1, g.NewAIObj.LastRegime)
        g.AIRunning = True
        g.NewAIObj.ExecuteAI()
        g.NewAIObj.CloseAI()
        For u = 3 To 5
            Assert.True(g.HandyFunctionsObj.Distance(g.Data.UnitObj(u).X, g.Data.UnitObj(u).Y, 0, 1, 4) < 6, "unit " & u.ToString & " at " & g.Data.UnitObj(u).X.ToString & "," & g.Data.UnitObj(u).Y.ToString)
        Next
        Assert.False(g.AIRunning)
    End Sub

    ''' <summary>
    ''' MakeGroups in later turns: a regime first planned in round 2 (a game loaded then, so no
    ''' groups are stored yet) gets a group for each of its two HQs, and in round 3 it plans with
    ''' those stored groups and a group for its new HQ.
    ''' </summary>
    <Fact>
    Public Sub AiGroupsLaterTurnsAndNewHqs()
        Dim g As GameClass = MakeFront()
        Dim hq As Integer

        hq = SEScenario.AddTroops(g, 1, 8, 9, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.Round = 2
        InitAI(g)
        Assert.Equal(1, g.Data.RegimeObj(1).AIGroupCounter)

        g.Data.Round = 3
        hq = SEScenario.AddTroops(g, 1, 9, 0, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        InitAI(g)
        Assert.Equal(1, g.NewAIObj.LastRegime)
        Assert.True(g.Data.UnitObj(hq).AIGroup > -1)
    End Sub

    ''' <summary>
    ''' The area groups the strategy plans by: with 25 areas (2 x 2 hexes; borders without roads,
    ''' RuleVar 385) the planning starts with two groups of neighbouring areas covering every
    ''' area, MergeAreaGroups joins them, and InitAI's planning itself ends with one group.
    ''' </summary>
    <Fact>
    Public Sub AreaGroupsCoverEveryAreaAndMergeDownToOne()
        Dim g As GameClass = MakeFront()
        Dim ai As NewAIClass = g.NewAIObj
        Dim a, b, x, y As Integer
        Dim linked As Boolean

        For x = 0 To 9
            For y = 0 To 9
                g.Data.MapObj(0).HexObj(x, y).AreaCode(0) = 1 + x \ 2 + 5 * (y \ 2)
            Next
        Next
        For a = 4 To 24
            g.Data.AddArea()
            g.Data.AreaObj(a).Code = a + 1
        Next
        g.Data.RuleVar(385) = 1
        InitAI(g)
        Assert.Equal(25, ai.AreaCount)
        Assert.Equal(1, ai.AreaGroupCount)

        ai.SetInitialAreaGroups(False)
        Assert.Equal(2, ai.AreaGroupCount)
        For a = 1 To ai.AreaCount
            Assert.InRange(ai.AreaGroup(a), 1, 2)
            linked = False
            For b = 1 To ai.AreaCount
                If b <> a And ai.AreaGroup(b) = ai.AreaGroup(a) And ai.AreaBorder(a, b) > 0 Then linked = True
            Next
            Assert.True(linked, "area " & a.ToString & " has no neighbour in its group")
        Next
        ai.MergeAreaGroups()
        Assert.Equal(1, ai.AreaGroupCount)
        For a = 1 To ai.AreaCount
            Assert.Equal(1, ai.AreaGroup(a))
        Next
    End Sub

    ''' <summary>
    ''' The move matrix of a unit (MakeMoveMatrix, as the corps moves build it): with 20 AP the
    ''' prediction reaches 2 hexes south and CompleteMoveMatrix carries on to three turns (60 AP),
    ''' with the route back through the hexes before; the road hex 4 west (20 AP) keeps the
    ''' prediction's cost and the enemy's hex beyond stays out of reach.
    ''' </summary>
    <Fact>
    Public Sub MoveMatrixReachesThreeTurnsAndStopsAtTheEnemy()
        Dim g As GameClass = MakeFront()
        Dim ai As NewAIClass = g.NewAIObj
        Dim slot As Integer

        InitAI(g)
        g.Data.SFObj(g.Data.UnitObj(3).SFList(0)).Ap = 20
        ai.OpGroup = g.Data.UnitObj(3).AIGroup
        ai.MakeMoveMatrix(False, False)
        slot = g.Data.UnitObj(3).TempSlot
        Assert.True(slot > 0)
        Assert.Equal(20, ai.MoveMatrix(slot, 7, 6))
        Assert.Equal(40, ai.MoveMatrix(slot, 7, 8))
        Assert.Equal(50, ai.MoveMatrix(slot, 7, 9))
        Assert.Equal(8, CInt(ai.MoveMatrixCameFrom(slot, 7, 9).y))
        Assert.Equal(20, ai.MoveMatrix(slot, 3, 4))
        Assert.Equal(9999, ai.MoveMatrix(slot, 2, 4))
    End Sub

    ''' <summary>
    ''' An event changes the type of a location whose old type has no structural points (the
    ''' scenario's city type): the location takes the new type at full structure.
    ''' </summary>
    <Fact>
    Public Sub ChangingALocationTypeWithoutStructureKeepsItWhole()
        Dim g As GameClass = TurnTests.MakeScenario()
        Dim loc As Integer

        g.Data.AddLocType()
        g.Data.LocTypeObj(1).Name = "Fort"
        g.Data.LocTypeObj(1).StructuralPts = 200
        g.EventRelatedObj.ExecChangeLocType2(3, 3, 0, 0, "")
        loc = g.Data.MapObj(0).HexObj(3, 3).Location2
        Assert.True(loc > -1)
        g.EventRelatedObj.ExecChangeLocType2(3, 3, 1, 0, "")
        Assert.Equal(1, g.Data.LocObj(loc).Type)
        Assert.Equal(200, g.Data.LocObj(loc).StructuralPts)
    End Sub

    ''' <summary>
    ''' An event removes every troop of the scenario (ExecRemoveTroopsGlobal at 100%) while one
    ''' infantry unit is aboard its HQ (LoadUnit, off the map): both emptied infantry units are
    ''' deleted and the HQs stay.
    ''' </summary>
    <Fact>
    Public Sub RemovingAllTroopsDeletesAUnitAboardAnother()
        Dim g As GameClass = TurnTests.MakeScenario()

        g.ProcessingObj.LoadUnit(1, 0)
        Assert.Equal(-1, g.Data.UnitObj(1).X)
        g.EventRelatedObj.ExecRemoveTroopsGlobal(-1, -1, -1, 100, "")
        Assert.Equal(1, g.Data.UnitCounter)
        Assert.True(g.Data.UnitObj(0).IsHQ)
        Assert.True(g.Data.UnitObj(1).IsHQ)
    End Sub

    ''' <summary>
    ''' The similarity of a character with a single idea (ranked first, weight 6) to a faction that
    ''' scores that idea 5 (SE_Data list 202): (5 - 3) * (6 - 3) = 6.
    ''' </summary>
    <Fact>
    Public Sub SimilarityOfASingleIdeaWithAFaction()
        Dim g As GameClass = SEScenario.MakeWar(9, 9)
        Dim ideas As New SimpleStringList

        SEScenario.List(g, 202).AddRowWithData("1", "idea1", "5")
        ideas.AddWeight("idea1", 10)
        Assert.Equal(6, g.EventRelatedObj.Helper_GetSimilarityWithFaction(ideas, 1))
    End Sub

    ''' <summary>
    ''' Supply sources kept as regime slots (RuleVar 335: blocks of x, y, -, on): regime 1 has its
    ''' city (8, 4) and a second source at (1, 4) that the enemy holds. Supply still spreads from the
    ''' city to the own area next to it (x 5-7), when the groups are reordered and when the strategy
    ''' scores supply.
    ''' </summary>
    <Fact>
    Public Sub SupplySpreadsFromTheSourceHeldWhenAnotherIsLost()
        Dim g As GameClass = MakeFront()
        Dim ai As NewAIClass = g.NewAIObj
        Dim r As RegimeClass = g.Data.RegimeObj(1)
        Dim a As Integer

        g.Data.RuleVar(335) = 100
        r.RegimeSlot(100) = 8 : r.RegimeSlot(101) = 4 : r.RegimeSlot(103) = 1
        r.RegimeSlot(104) = 1 : r.RegimeSlot(105) = 4 : r.RegimeSlot(107) = 1
        InitAI(g)
        a = ai.AreaMatrixWide(6, 4)
        Assert.NotEqual(ai.AreaMatrixWide(8, 4), a)
        ai.ReOrderGroups(False)
        Assert.Equal(1, ai.FriendlySupply(a))
        ai.GetStrategyScore_FriendlySupply(False, 0)
        Assert.Equal(1, ai.FriendlySupply(a))
    End Sub

    ''' <summary>
    ''' The sand table of a regime whose corps HQ (historical type 5) has a unit aboard another of
    ''' its units, off the map (LoadUnit, X -1): AutoSetup gives the corps its area with the unit
    ''' on the map in it.
    ''' </summary>
    <Fact>
    Public Sub SandTableSetsUpACorpsWithAUnitAboard()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim sand As SandAIClass
        Dim hq, unr, aboard As Integer
        SEScenario.AddTroops(g, 1, 9, 5, 0, 1)
        hq = SEScenario.AddTroops(g, 0, 2, 1, 0, 1)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Type = 5
        unr = SEScenario.AddTroops(g, 0, 4, 1, 0, 4)
        g.Data.UnitObj(unr).HQ = hq
        aboard = SEScenario.AddTroops(g, 0, 4, 1, 0, 4)
        g.Data.UnitObj(aboard).HQ = hq
        g.ProcessingObj.LoadUnit(aboard, unr)
        Assert.Equal(-1, g.Data.UnitObj(aboard).X)
        SEScenario.AddTroops(g, 1, 6, 1, 0, 4)
        g.Data.RegimeObj(0).AI = True
        sand = New SandAIClass(False)
        sand.AutoSetup(5)
        Assert.Equal(0, sand.sandState.sandAreaCounter)
        Assert.True(sand.sandState.sandArea(0).HasUnit(unr))
    End Sub

    ''' <summary>
    ''' An army HQ (historical type 6) shares its units out over its corps' areas, as each DC2 AI
    ''' turn begins (higherHQassignments): its weak unit 0 stands in the army's own area, its two
    ''' strong units in the first corps' area and none in the second's. The weak unit moves to the
    ''' second corps' area and leaves the army's.
    ''' </summary>
    <Fact>
    Public Sub ArmyHqMovesItsUnitToTheEmptyCorpsArea()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim sand As New SandAIClass(False)
        Dim area(2) As SandAreaClass
        Dim hq(2) As Integer
        Dim unr(2) As Integer
        Dim i As Integer
        For i = 0 To 2
            unr(i) = SEScenario.AddTroops(g, 0, 4, 1 + i, 0, 1)
        Next
        sand.sandState = New SandStateClass
        For i = 0 To 2
            hq(i) = SEScenario.AddTroops(g, 0, 2, 1 + i, 0, 1)
            g.Data.UnitObj(hq(i)).IsHQ = True
            g.Data.HistoricalUnitObj(g.Data.UnitObj(hq(i)).Historical).Type = 5
            If i > 0 Then g.Data.UnitObj(hq(i)).HQ = hq(0)
            area(i) = New SandAreaClass
            area(i).id = 1
            area(i).level = 5
            sand.sandState.AddArea(area(i))
            area(i).AddUnit(hq(i))
            g.Data.UnitObj(hq(i)).sandAIGroup = area(i).id
        Next
        g.Data.HistoricalUnitObj(g.Data.UnitObj(hq(0)).Historical).Type = 6
        area(0).level = 6
        For i = 0 To 2
            g.Data.UnitObj(unr(i)).HQ = hq(0)
            g.Data.UnitObj(unr(i)).TempUnitPowerAbs = 45
            area(Math.Min(i, 1)).AddUnit(unr(i))
            g.Data.UnitObj(unr(i)).sandAIGroup = area(Math.Min(i, 1)).id
        Next
        g.Data.UnitObj(unr(0)).TempUnitPowerAbs = 10
        Assert.Equal(0, unr(0))

        sand.higherHQassignments()

        Assert.Equal(area(2).id, g.Data.UnitObj(0).sandAIGroup)
        Assert.True(area(2).HasUnit(0))
        Assert.False(area(0).HasUnit(0))
        Assert.Equal(2, area(1).unitCounter)
    End Sub

    ''' <summary>
    ''' AutoSetup of regime 0's sand table on MakeWar(w, w) with three corps HQs (units 1 to 3),
    ''' each on one front hex, the three hexes touching one another ((3,2), (4,2), (4,3)) and each
    ''' facing one enemy hex ((2,2), (5,1), (5,3)); every other hex is no one's and each hex keeps
    ''' its owner. The HQs' strengths are 20, 30 and 10.
    ''' </summary>
    Private Shared Function SetUpThreeCorps(ByVal w As Integer, ByVal vp As Integer) As SandAIClass
        Dim g As GameClass = SEScenario.MakeWar(w, w)
        Dim sand As SandAIClass
        Dim x, y, i, hq As Integer
        For x = 0 To w
            For y = 0 To w
                g.Data.MapObj(0).HexObj(x, y).Regime = -1
            Next
        Next
        g.Data.MapObj(0).HexObj(2, 2).Regime = 1
        g.Data.MapObj(0).HexObj(5, 1).Regime = 1
        g.Data.MapObj(0).HexObj(5, 3).Regime = 1
        g.Data.MapObj(0).HexObj(5, 1).VP = vp
        g.Data.LandscapeTypeObj(0).FuzzyOwnerAssured = True
        SEScenario.AddTroops(g, 1, 5, 1, 0, 1)
        For i = 0 To 2
            hq = SEScenario.AddTroops(g, 0, {3, 4, 4}(i), {2, 2, 3}(i), 0, 1)
            g.Data.MapObj(0).HexObj(g.Data.UnitObj(hq).X, g.Data.UnitObj(hq).Y).Regime = 0
            g.Data.UnitObj(hq).IsHQ = True
            g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Type = 5
            ' The strength AutoSetup compares the sectors by, as an earlier AI pass left it.
            g.Data.UnitObj(hq).TempUnitPowerAbs = {20, 30, 10}(i)
        Next
        g.Data.RegimeObj(0).AI = True
        sand = New SandAIClass(False)
        sand.AutoSetup(5)
        Return sand
    End Function

    Private Shared Sub AssertEveryHqHasAnArea(ByVal sand As SandAIClass)
        Dim a, hq As Integer
        Dim found As Boolean
        For hq = 1 To 3
            found = False
            For a = 0 To sand.sandState.sandAreaCounter
                If sand.sandState.sandArea(a).HasUnit(hq) Then found = True
            Next
            Assert.True(found, "HQ " & hq.ToString & " is in no area")
        Next
    End Sub

    ''' <summary>
    ''' The sand table of three small corps sectors side by side (SetUpThreeCorps): the first joins
    ''' the stronger second, and the weakest third stays a sector of its own. Every HQ is in a
    ''' sand area.
    ''' </summary>
    <Fact>
    Public Sub SandTableGivesEachOfThreeSmallCorpsSectorsAnArea()
        AssertEveryHqHasAnArea(SetUpThreeCorps(7, 0))
    End Sub

    ''' <summary>
    ''' Three small corps sectors (SetUpThreeCorps) on a map of 41 x 41 hexes, where sectors this
    ''' shallow are joined to a neighbour, and VP 1 on the enemy hex by the second HQ, which keeps
    ''' its sector: the first sector joins the second, then the third, shallow and weaker than
    ''' the first, joins the second too. Every HQ is in a sand area.
    ''' </summary>
    <Fact>
    Public Sub SandTableJoinsAShallowCorpsSectorToALiveNeighbour()
        AssertEveryHqHasAnArea(SetUpThreeCorps(40, 1))
    End Sub

    ''' <summary>
    ''' The sand table of three small corps sectors (SetUpThreeCorps), set up again with a fourth corps
    ''' HQ at (0, 7), on an own hex far from the front, so it joins as an area without front hexes.
    ''' Every hex of the sand table belongs to an area that exists.
    ''' </summary>
    <Fact>
    Public Sub SandTableWithAJoiningAreaKeepsMergedSectorsMerged()
        Dim sand As SandAIClass = SetUpThreeCorps(7, 0)
        Dim g As GameClass = sand.game
        Dim hq, x, y As Integer
        hq = SEScenario.AddTroops(g, 0, 0, 7, 0, 1)
        g.Data.MapObj(0).HexObj(0, 7).Regime = 0
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Type = 5
        sand.AutoSetup(5)
        For x = 0 To 7
            For y = 0 To 7
                If sand.sandState.sandAreaMatrix.Value(x, y) > 0 Then Assert.NotNull(sand.sandState.FindArea(sand.sandState.sandAreaMatrix.Value(x, y)))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Inertia (RuleVar 832) for a regime with one HQ, so one group: in round 2 its group plans to
    ''' attack area 2 and keeps its orders with the regime. Had it last attacked area 1 (the enemy
    ''' city), the round-3 plan keeps that attack for the group's units.
    ''' </summary>
    <Fact>
    Public Sub AiGroupOfASingleHqKeepsItsLastAttack()
        Dim g As GameClass = MakeFront()
        Dim r As RegimeClass = g.Data.RegimeObj(1)

        g.Data.RuleVar(832) = 1
        g.Data.Round = 2
        InitAI(g)
        Assert.Equal(0, r.AIGroupCounter)
        Assert.Equal(2, r.AIGroupLastAttack(0))
        r.AIGroupLastAttack(0) = 1
        g.Data.Round = 3
        InitAI(g)
        Assert.Equal(1, g.Data.UnitObj(2).AIAttack)
        Assert.Equal(1, g.Data.UnitObj(3).AIAttack)
    End Sub

    ''' <summary>
    ''' Subcorps groups (RuleVar 889) under regime 1's HQ made a corps (historical type 5): the
    ''' infantry at (7, 4) is a subcorps of one unit, the two at (7, 3) and (7, 5) one subcorps
    ''' (historical type 2). The AI splits off a group for the two-unit subcorps only.
    ''' </summary>
    <Fact>
    Public Sub AiSplitsOffOnlyASubcorpsOfMoreThanOneUnit()
        Dim g As GameClass = MakeFront()
        Dim r As RegimeClass = g.Data.RegimeObj(1)

        g.Data.RuleVar(889) = 1
        g.Data.HistoricalUnitObj(g.Data.UnitObj(2).Historical).Type = 5
        g.Data.HistoricalUnitObj(g.Data.UnitObj(3).Historical).Type = 2
        g.Data.HistoricalUnitObj(g.Data.UnitObj(4).Historical).Type = 2
        g.Data.UnitObj(5).Historical = g.Data.UnitObj(4).Historical
        InitAI(g)
        Assert.Equal(1, r.AIGroupCounter)
        Assert.Equal(g.Data.UnitObj(4).Historical, r.AIGroupHis(1))
    End Sub

    ''' <summary>
    ''' Subcorps groups (RuleVar 889) under regime 1's HQ made a corps: its only subcorps is the two
    ''' infantry at (7, 3) and (7, 5). The AI splits off a group for it.
    ''' </summary>
    <Fact>
    Public Sub AiSplitsOffTheOnlySubcorpsOfACorps()
        Dim g As GameClass = MakeFront()

        g.Data.RuleVar(889) = 1
        g.Data.HistoricalUnitObj(g.Data.UnitObj(2).Historical).Type = 5
        g.Data.HistoricalUnitObj(g.Data.UnitObj(4).Historical).Type = 2
        g.Data.UnitObj(5).Historical = g.Data.UnitObj(4).Historical
        InitAI(g)
        Assert.Equal(1, g.Data.RegimeObj(1).AIGroupCounter)
    End Sub

    ''' <summary>
    ''' Subcorps groups (RuleVar 889): regime 1 plans in round 2 with a group for its HQ, one for a
    ''' second HQ made a corps at (9, 8) and one for the corps' subcorps, the two units at (9, 7)
    ''' and (9, 9). The first HQ and its units are then destroyed: in round 3 the subcorps, now
    ''' group 1, still has the corps, now group 0, as its top group.
    ''' </summary>
    <Fact>
    Public Sub AiSubcorpsKeepsItsCorpsWhenAnEarlierGroupIsRemoved()
        Dim g As GameClass = MakeFront()
        Dim hq, u, y As Integer

        g.Data.RuleVar(889) = 1
        hq = SEScenario.AddTroops(g, 1, 9, 8, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Type = 5
        For y = 7 To 9 Step 2
            u = SEScenario.AddTroops(g, 1, 9, y, 0, 10)
            g.Data.UnitObj(u).HQ = hq
        Next
        g.Data.UnitObj(u).Historical = g.Data.UnitObj(hq + 1).Historical
        g.Data.HistoricalUnitObj(g.Data.UnitObj(u).Historical).Type = 2
        g.Data.Round = 2
        InitAI(g)
        Assert.Equal(1, g.Data.RegimeObj(1).AICorpsTopGroup(2))
        For u = 2 To 5
            g.Data.RemoveUnit(2, g)
        Next
        g.Data.Round = 3
        InitAI(g)
        Assert.Equal(1, g.Data.RegimeObj(1).AIGroupCounter)
        Assert.Equal(0, g.Data.RegimeObj(1).AICorpsTopGroup(1))
    End Sub

    ''' <summary>
    ''' MakeGroups in round 3 for a regime that planned in round 2 with a group for its HQ and one
    ''' for a second HQ at (9, 9) and its unit at (9, 8). That unit then boards the first HQ
    ''' (LoadUnit) and the second HQ is destroyed: its group goes and the unit aboard is left
    ''' without a group, not put in the first HQ's.
    ''' </summary>
    <Fact>
    Public Sub AiUnitAboardLeavesTheGroupOfItsDestroyedHq()
        Dim g As GameClass = MakeFront()
        Dim u, hq As Integer

        u = SEScenario.AddTroops(g, 1, 9, 8, 0, 10)
        hq = SEScenario.AddTroops(g, 1, 9, 9, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(u).HQ = hq
        g.Data.Round = 2
        InitAI(g)
        Assert.Equal(1, g.Data.UnitObj(u).AIGroup)
        g.ProcessingObj.LoadUnit(u, 2)
        g.Data.RemoveUnit(hq, g)
        g.Data.Round = 3
        InitAI(g)
        Assert.Equal(-1, g.Data.UnitObj(u).AIGroup)
    End Sub

    ''' <summary>
    ''' The sand table of a regime whose corps HQ (historical type 5) is unit 0, with one unit under it
    ''' facing the enemy: AutoSetup gives the corps its area, with that unit in it.
    ''' </summary>
    <Fact>
    Public Sub SandTableSetsUpACorpsWhoseHqIsUnitZero()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim sand As SandAIClass
        Dim unr As Integer
        SEScenario.AddTroops(g, 0, 2, 1, 0, 1)
        g.Data.UnitObj(0).IsHQ = True
        g.Data.HistoricalUnitObj(g.Data.UnitObj(0).Historical).Type = 5
        unr = SEScenario.AddTroops(g, 0, 4, 1, 0, 4)
        g.Data.UnitObj(unr).HQ = 0
        SEScenario.AddTroops(g, 1, 6, 1, 0, 4)
        g.Data.RegimeObj(0).AI = True
        sand = New SandAIClass(False)
        sand.AutoSetup(5)
        Assert.Equal(0, sand.sandState.sandAreaCounter)
        Assert.True(sand.sandState.sandArea(0).HasUnit(unr))
    End Sub

End Class
