''' <summary>
''' Unit orders, turn processing and the game loop, on a small scenario
''' built through DataClass's own Add calls.
''' </summary>
Public Class TurnTests

    ''' <summary>
    ''' SEScenario.MakeWar's 10 x 10 map with the SE_Data library lists the turn steps and the
    ''' battles read, two regimes at war, a people and one troop type, made into: open land (move
    ''' cost 10 for every move type, supply too), an impassable landscape type, the road type
    ''' costing 5, infantry (per 10 troops 10 supply used a turn and 100 carried), a supply item
    ''' type and a city type making 300 production points. Regime 0 (human) owns the west (x below
    ''' 5), regime 1 (AI) the east, each with a city producing supply for the HQ in it and an
    ''' infantry unit under that HQ: HQ 0 at (1, 4) and unit 1 at (2, 4) for regime 0, HQ 2 at
    ''' (8, 4) and unit 3 at (7, 4) for regime 1. All units are of historical units. Round 1,
    ''' regime 0's turn.
    ''' </summary>
    Friend Shared Function MakeScenario() As GameClass
        Dim g As GameClass = SEScenario.MakeWar(9, 9)
        Dim d As DataClass = g.Data
        Dim x, y, r, hq, u As Integer

        d.LandscapeTypeObj(0).Name = "Plain"
        d.AddLandscapeType()
        d.LandscapeTypeObj(1).Name = "Mountain"
        d.RoadTypeObj(0).Name = "Road"
        For x = 0 To 19
            d.LandscapeTypeObj(0).MoveCost(x) = 10
            d.RoadTypeObj(0).MoveCostOverrule(x) = 5
        Next
        d.SFTypeObj(0).Name = "Infantry"
        d.SFTypeObj(0).PowerPts = 10
        d.SFTypeObj(0).SupplyCarry = 10
        d.SFTypeObj(0).BasicSupplyNeed = 1
        d.SFTypeObj(0).AttackPower(0) = 20
        d.SFTypeObj(0).AttackPowerDef(0) = 20
        d.SFTypeObj(0).HitPoints(0) = 20
        d.SFTypeObj(0).HitPointsDef(0) = 20
        For r = 0 To 1
            d.RegimeObj(r).People = 0
        Next
        d.RegimeObj(1).AI = True
        d.AddItemType()
        d.ItemTypeObj(0).Name = "Supply"
        d.ItemTypeObj(0).IsSupply = True
        d.ItemTypeObj(0).ProdWeight = 1
        d.ItemTypeObj(0).PeopleGroup(0) = True
        d.AddLocType()
        d.LocTypeObj(0).Name = "City"
        d.LocTypeObj(0).MaxProd = 300
        d.LocTypeObj(0).ItemGroup(0) = True
        For x = 0 To 9
            For y = 0 To 9
                d.MapObj(0).HexObj(x, y).LandscapeType = 0
                If x < 5 Then d.MapObj(0).HexObj(x, y).Regime = 0 Else d.MapObj(0).HexObj(x, y).Regime = 1
            Next
        Next
        For r = 0 To 1
            x = 1 + 7 * r
            hq = SEScenario.AddTroops(g, r, x, 4, 0, 10)
            d.UnitObj(hq).IsHQ = True
            u = SEScenario.AddTroops(g, r, x + 1 - 2 * r, 4, 0, 10)
            d.UnitObj(u).HQ = hq
            d.AddLoc(x, 4, 0)
            d.MapObj(0).HexObj(x, 4).Location = r
            d.LocObj(r).Type = 0
            d.LocObj(r).People = 0
            d.LocObj(r).HQ = hq
            d.LocObj(r).Production(0) = 0
            d.LocObj(r).ProdPercent(0) = 100
        Next
        ' As HandyFunctionsClass.LoadGameNow gives a loaded game its DC2 AI.
        g.DC2AIObj = New DC2AIClass(g)
        Return g
    End Function

    ''' <summary>
    ''' The scenario as the set-up screen's START leaves it: round 0, no regime on turn, AI moves
    ''' hidden; the game loop opens round 1. The game folder has its logs folder, which the AI
    ''' writes to.
    ''' </summary>
    Friend Shared Function MakeNewGame() As GameClass
        Dim g As GameClass = MakeScenario()
        IO.Directory.CreateDirectory(g.AppPath & "logs")
        g.Data.Round = 0
        g.Data.Turn = -1
        g.Data.DontShowAIMove = True
        g.HandyFunctionsObj.RedimStats()
        Return g
    End Function

    ''' <summary>
    ''' The move order as the order window starts it and the map window carries it out: the
    ''' prediction, then ExecuteMovement to a hex two steps east. The unit stands there, has spent
    ''' the path's 20 AP and took the hex it entered.
    ''' </summary>
    <Fact>
    Public Sub MoveOrderMovesTheUnitAndSpendsItsPoints()
        Dim g As GameClass = MakeScenario()
        Dim res As OrderResult

        g.Data.MapObj(0).HexObj(4, 4).Regime = -1
        g.HandyFunctionsObj.MakeMovePrediction(1, 2, 4, 0, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
        Assert.Equal(20, g.EditObj.TempValue(0).Value(4, 4))
        res = g.ProcessingObj.ExecuteMovement(1, 2, 4, 0, 4, 4, 0, False, False)
        Assert.True(res.OK)
        Assert.Equal(-1, res.BattleUnit)
        Assert.Equal(4, g.Data.UnitObj(1).X)
        Assert.Equal(80, g.Data.SFObj(1).Ap)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(4, 4).Regime)
        Assert.Equal(1, g.Data.MapObj(0).HexObj(4, 4).UnitList(0))
        Assert.Equal(-1, g.Data.MapObj(0).HexObj(2, 4).UnitCounter)
    End Sub

    ''' <summary>
    ''' The move rules the prediction sets for the map window (a hex is a move target when its
    ''' cost is below 9999): with 30 AP an impassable hex, a hex with an enemy unit and a hex past
    ''' the points cannot be entered; a road step costs the road's 5; the enemy next to a hex
    ''' reached with 10 AP to spare can be attacked.
    ''' </summary>
    <Fact>
    Public Sub MoveRulesBlockImpassableAndEnemyHexesAndLimitThePoints()
        Dim g As GameClass = MakeScenario()
        Dim side, attackSides As Integer

        g.Data.MapObj(0).HexObj(2, 3).LandscapeType = 1
        g.Data.MapObj(0).HexObj(2, 5).RoadType(g.HandyFunctionsObj.HexFacing(2, 5, 0, 2, 6, 0) - 1) = 0
        g.Data.MapObj(0).HexObj(7, 4).RemoveUnitFromList(3)
        g.Data.UnitObj(3).X = 4
        g.Data.MapObj(0).HexObj(4, 4).AddUnitToList(3)
        g.Data.SFObj(1).Ap = 30
        g.HandyFunctionsObj.MakeMovePrediction(1, 2, 4, 0, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
        Assert.Equal(9999, g.EditObj.TempValue(0).Value(2, 3))
        Assert.Equal(9999, g.EditObj.TempValue(0).Value(4, 4))
        Assert.Equal(10, g.EditObj.TempValue(0).Value(3, 4))
        Assert.Equal(15, g.EditObj.TempValue(0).Value(2, 6))
        Assert.Equal(25, g.EditObj.TempValue(0).Value(2, 7))
        Assert.Equal(9999, g.EditObj.TempValue(0).Value(2, 8))
        attackSides = 0
        For side = 0 To 5
            If g.EditObj.TempAttack(0).Value(4, 4, side) Then attackSides += 1
        Next
        Assert.True(attackSides > 0)
    End Sub

    ''' <summary>
    ''' Zones of control: with regime 1's ZOC set as its turn start leaves it, regime 0's unit
    ''' enters a hex of regime 1 next to the enemy unit at (7, 4) for 10 AP plus the ZOC penalty
    ''' (RuleVar 323, 1), and no route of the prediction passes through such a hex.
    ''' </summary>
    <Fact>
    Public Sub ZocHexesCanBeEnteredButNotPassed()
        Dim g As GameClass = MakeScenario()
        Dim x, y As Integer
        Dim c As Coordinate

        g.ProcessingObj.SetInitialReconAndZOC(1)
        Assert.True(g.Data.MapObj(0).HexObj(6, 4).ZocPts(1) > 0)
        g.HandyFunctionsObj.MakeMovePrediction(1, 2, 4, 0, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
        Assert.Equal(41, g.EditObj.TempValue(0).Value(6, 4))
        For x = 0 To 9
            For y = 0 To 9
                c = g.EditObj.TempCameFrom(0).Value(x, y)
                If g.EditObj.TempValue(0).Value(x, y) < 9999 And c.onmap Then
                    If g.Data.MapObj(0).HexObj(c.x, c.y).Regime = 1 Then
                        Assert.True(g.Data.MapObj(0).HexObj(c.x, c.y).ZocPts(1) = 0, "route through " & c.x.ToString & "," & c.y.ToString)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The game loop's first tick opens round 1 at regime 0. Its turn start makes the city's 300
    ''' supply for the HQ (the regime's production of the round; regime 1 makes nothing yet), the
    ''' supply system sends the infantry its use and store (110) and the HQ keeps the rest, each
    ''' then uses its 10: the infantry is fully supplied (100 AP) with its store of 100 left.
    ''' Then the window asks regime 0 to log in.
    ''' </summary>
    <Fact>
    Public Sub TurnStartProducesSupplyAndSuppliesTheUnits()
        Dim g As GameClass = MakeNewGame()
        Dim scr As New GameLoopScreenClass2(g, g.FormRef, True)

        g.Data.SFObj(1).Ap = 0
        scr.HandleTimer()
        Assert.Equal(1, g.Data.Round)
        Assert.Equal(0, g.Data.Turn)
        Assert.False(g.Data.InTurn)
        Assert.Equal(300, g.Data.RegimeObj(0).SProd(0, 1))
        Assert.Equal(0, g.Data.RegimeObj(1).SProd(0, 1))
        Assert.Equal(100, g.Data.UnitObj(1).Supply)
        Assert.Equal(180, g.Data.UnitObj(0).Supply)
        Assert.Equal(100, g.Data.UnitObj(1).SupplyConsume)
        Assert.Equal(100, g.Data.SFObj(1).Ap)
    End Sub

    ''' <summary>
    ''' The set-up screen's START (IntroWindowClass2 on the start screen, as a loaded scenario
    ''' shows it): the game begins at round 0 with recon and ZOC set up for the regimes up to the
    ''' one in turn, and Form1 switches to the loop (13), whose first tick opens round 1 at
    ''' regime 0.
    ''' </summary>
    <Fact>
    Public Sub SetUpStartBeginsTheGameInTheLoop()
        Dim g As GameClass = MakeScenario()
        Dim f As Form1 = g.FormRef

        g.EditObj.ShowInitialMenu = False
        StartTests.StartedForm(f)
        f.Screeny = New FirstScreenClass2(g, f, True)
        StartTests.MouseDown(f, 128 + 850, 730)
        Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
        Assert.Equal(0, g.Data.Round)
        Assert.True(g.Data.MapObj(0).HexObj(3, 4).ZocPts(0) > 0)
        Tick(f)
        Assert.Equal(1, g.Data.Round)
        Assert.Equal(0, g.Data.Turn)
        Assert.False(g.Data.InTurn)
    End Sub

    ''' <summary>
    ''' The hand-over as Form1 drives it (its timer ticks and clicks, its screen switch): the loop
    ''' screen stops at human regime 0, who logs in and starts the turn (the play screen, 11) and
    ''' ends it there (back to the loop, 13); the loop closes that turn, lets AI regime 1 play in
    ''' the AI thread (its unit moves) and, after it, opens round 2 at regime 0.
    ''' </summary>
    <Fact>
    Public Sub LoopHandsTheTurnFromHumanToAiAndOnToTheNextRound()
        Dim g As GameClass = MakeNewGame()

        PlayRoundOne(g)
        Assert.Equal(1, g.NewAIObj.LastRegime)
        Assert.False(g.Data.UnitObj(3).X = 7 And g.Data.UnitObj(3).Y = 4)
    End Sub

    ''' <summary>
    ''' With AI moves shown to the one human player, the loop hands the AI turn to the history
    ''' screen (16), which follows the AI and, when it is done, goes back to the loop (13) for
    ''' round 2. The watch ends history mode: on round 2's play screen the map takes a click
    ''' again, a left click on unit 1 at (2, 4) (map at zoom 0) selects it.
    ''' </summary>
    <Fact>
    Public Sub LoopShowsTheAiTurnInTheHistoryScreen()
        Dim g As GameClass = MakeNewGame()
        Dim f As Form1 = g.FormRef

        g.Data.DontShowAIMove = False
        Assert.Contains(GetType(HistoryScreenClass2), PlayRoundOne(g))
        StartTests.MouseDown(f, 128 + 450, 727)
        StartTests.MouseDown(f, 128 + 505, 727)
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
        StartTests.MouseDown(f, f.Screeny.WindowX(0) + 53 * (2 - g.CornerX) + 32, f.Screeny.WindowY(0) + 48 * (4 - g.CornerY) + 24)
        Assert.Equal(1, g.EditObj.UnitSelected)
        Assert.Equal({2, 4}, {g.SelectX, g.SelectY})
    End Sub

    ''' <summary>
    ''' The hand-over in the classic look (RuleVar 839 = 0, a saved game of it): the loop (4)
    ''' starts the human turn in the classic play screen (3), whose End Turn (answered Yes) goes
    ''' back to the loop, which closes the turn and goes on to the AI regime, not back to the
    ''' same human.
    ''' </summary>
    <Fact>
    Public Sub ClassicEndTurnHandsTheTurnOn()
        Dim g As GameClass = MakeNewGame()
        Dim f As Form1 = g.FormRef
        Dim yes As New System.Windows.Forms.Timer
        Dim i As Integer

        g.Data.RuleVar(839) = 0
        StartTests.StartedForm(f)
        f.Screeny = New GameLoopScreenClass(g, f)
        Tick(f)
        StartTests.MouseDown(f, 128 + 450, 727)
        StartTests.MouseDown(f, 128 + 505, 727)
        Assert.IsType(Of PlayScreenClass)(f.Screeny)

        yes.Interval = 100
        AddHandler yes.Tick, Sub()
                                 For Each frm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                     If frm.GetType().Name = "MessageBoxForm" Then frm.DialogResult = System.Windows.Forms.DialogResult.Yes
                                 Next
                             End Sub
        yes.Start()
        StartTests.MouseDown(f, g.ScreenWidth - 220 + 110, 88)
        yes.Stop()
        Assert.IsType(Of GameLoopScreenClass)(f.Screeny)
        For i = 1 To 600
            Tick(f)
            If g.Data.Round = 2 Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.Equal(2, g.Data.Round)
        Assert.Equal(0, g.Data.Turn)
    End Sub

    ''' <summary>
    ''' Plays round 1 through Form1: regime 0 logs in, starts and ends its turn, then timer ticks
    ''' until round 2 reaches regime 0 again. Returns the screens the ticks showed.
    ''' </summary>
    Private Shared Function PlayRoundOne(ByVal g As GameClass) As List(Of Type)
        Dim f As Form1 = g.FormRef
        Dim shown As New List(Of Type)
        Dim i As Integer

        StartTests.StartedForm(f)
        f.Screeny = New GameLoopScreenClass2(g, f, True)
        Tick(f)
        StartTests.MouseDown(f, 128 + 450, 727)
        StartTests.MouseDown(f, 128 + 505, 727)
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
        Assert.True(g.Data.InTurn)

        StartTests.MouseDown(f, g.ScreenWidth - 100, g.ScreenHeight - 20)
        Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
        For i = 1 To 600
            Tick(f)
            If Not shown.Contains(f.Screeny.GetType()) Then shown.Add(f.Screeny.GetType())
            If g.Data.Round = 2 And g.Data.Turn = 0 Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
        Assert.Equal(2, g.Data.Round)
        Assert.Equal(0, g.Data.Turn)
        Assert.False(g.Data.InTurn)
        Assert.False(g.AIThreadRunning)
        Return shown
    End Function

    ''' <summary>
    ''' One tick of Form1's timer.
    ''' </summary>
    Private Shared Sub Tick(ByVal f As Form1)
        GetType(Form1).GetMethod("Timer1_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, New Object() {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' CheckForWinner at the end of a turn: with 2 VP to win, regime 0 takes regime 1's VP hex
    ''' and wins when the loop closes its turn (regime 1 plays as a human here, so the loop stops
    ''' at its login).
    ''' </summary>
    <Fact>
    Public Sub TakingTheVictoryHexWinsAtTheTurnEnd()
        Dim g As GameClass = MakeScenario()
        Dim scr As GameLoopScreenClass2

        g.Data.VPWin = 2
        g.Data.MapObj(0).HexObj(1, 4).VP = 1
        g.Data.MapObj(0).HexObj(5, 4).VP = 1
        g.Data.RegimeObj(1).AI = False
        g.HandyFunctionsObj.MakeMovePrediction(1, 2, 4, 0, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
        g.ProcessingObj.ExecuteMovement(1, 2, 4, 0, 5, 4, 0, False, False)
        Assert.Equal(-1, g.Data.Winner)
        g.Data.InTurn = True
        scr = New GameLoopScreenClass2(g, g.FormRef, True)
        scr.HandleTimer()
        Assert.Equal(0, g.Data.Winner)
        Assert.Equal(1, g.Data.Turn)
    End Sub

    ''' <summary>
    ''' The simple upkeep (upkeep mode 3 in SE_Data 143) of ExecMakeUnitUpkeepCheck for a regime
    ''' with a unit that has no historical unit: that unit gets the simple gains (readiness +25)
    ''' like the others, without a request list.
    ''' </summary>
    <Fact>
    Public Sub SimpleUpkeepServesAUnitWithoutAHistoricalUnit()
        Dim g As GameClass = MakeScenario()
        Dim u, sf As Integer

        SEScenario.List(g, 143).AddRowWithData(g.Data.RegimeObj(0).id.ToString(), "3")
        u = g.Data.AddUnit(3, 4, 0)
        g.Data.UnitObj(u).Regime = 0
        sf = g.Data.AddSF(u)
        g.Data.SFObj(sf).Type = 0
        g.Data.SFObj(sf).Qty = 10
        g.Data.SFObj(sf).Rdn = 50
        Assert.Equal(-1, g.Data.UnitObj(u).Historical)
        g.EventRelatedObj.ExecMakeUnitUpkeepCheck("SE_Data", 0, 0, 0, "")
        Assert.Equal(75, g.Data.SFObj(sf).Rdn)
    End Sub

    ''' <summary>
    ''' Soldier pay in the full upkeep (upkeep mode 1, soldier pay 20 in SE_Data 364) with politics
    ''' on and an oligarch (trait 100902) commanding the regiment HQ (historical type 5): of each
    ''' unit's 20 credits of pay, 6 go to the commander and 14 to the men, so the treasury pays 20
    ''' a unit, 40 for the HQ and its infantry.
    ''' </summary>
    <Fact>
    Public Sub OligarchRedirectChargesTheTreasuryThePayOnce()
        Dim g As GameClass = MakeScenario()
        Dim rid As String = g.Data.RegimeObj(0).id.ToString()
        Dim hqHis As Integer = g.Data.UnitObj(0).Historical

        g.AddDLC(3)
        SEScenario.List(g, 156).AddRowWithData("79", "", "1")
        SEScenario.List(g, 143).AddRowWithData(rid, "1")
        SEScenario.List(g, 364).AddRowWithData(rid, "101", "20")
        SEScenario.List(g, 210).AddRowWithData(rid, "oligarchyScore", "40")
        SEScenario.List(g, 210).AddRowWithData(rid, "credits", "1000")
        g.Data.HistoricalUnitObj(hqHis).Type = 5
        SEScenario.List(g, 196).AddRowWithData("5", "", "", "", "", rid, "3", g.Data.HistoricalUnitObj(hqHis).ID.ToString())
        SEScenario.List(g, 196).SetData(0, "5", 49, "100", False)
        SEScenario.List(g, 376).AddRowWithData("5", "100902")
        g.EventRelatedObj.ExecMakeUnitUpkeepCheck("SE_Data", 0, 0, 0, "")
        Assert.Equal("12", SEScenario.List(g, 196).GetData(0, "5", 40))
        Assert.Equal("960", SEScenario.List(g, 210).GetData2(0, rid, 1, "credits", 2))
    End Sub

    ''' <summary>
    ''' The officer pool's appoint for an HQ whose officer has no auto events, of a pool officer
    ''' with two: the HQ's slot takes the pool officer's two events, the pool slot keeps none.
    ''' </summary>
    <Fact>
    Public Sub SwappingInAPoolOfficerWithAutoEventsGivesTheHqHisEvents()
        Dim g As GameClass = MakeScenario()
        Dim his1, his2 As Integer

        his1 = g.Data.UnitObj(0).Historical
        g.Data.HistoricalUnitObj(his1).CommanderName = "Old officer"
        g.Data.AddHistoricalUnit()
        his2 = g.Data.HistoricalUnitCounter
        g.Data.HistoricalUnitObj(his2).Pool = True
        g.Data.HistoricalUnitObj(his2).TempRegime = 0
        g.Data.HistoricalUnitObj(his2).CommanderName = "Pool officer"
        g.Data.HistoricalUnitObj(his2).AutoEventCounter = 1
        g.Data.HistoricalUnitObj(his2).AutoEvent = New Integer() {4, 7}
        g.Data.HistoricalUnitObj(his2).AutoChance = New Integer() {50, 100}
        g.ProcessingObj.SwapOfficer(g.Data.Turn, his1, his2, 0)
        Assert.Equal("Pool officer", g.Data.HistoricalUnitObj(his1).CommanderName)
        Assert.Equal(1, g.Data.HistoricalUnitObj(his1).AutoEventCounter)
        Assert.Equal({4, 7}, g.Data.HistoricalUnitObj(his1).AutoEvent)
        Assert.Equal(-1, g.Data.HistoricalUnitObj(his2).AutoEventCounter)
    End Sub

    ''' <summary>
    ''' The transfer window's transfer of 5 infantry between two units without an HQ (no paying
    ''' HQ), carried, with the land fuel rule (852, slot 851) and the oil hex rule 949 on: the
    ''' load of 1 hex x 5 x weight 100 = 5000 costs 5 of regime slot 0, and 5 of the 10 men go.
    ''' </summary>
    <Fact>
    Public Sub TransferBetweenUnitsWithoutAnHqPaysTheLandFuel()
        Dim g As GameClass = MakeScenario()
        Dim u As Integer

        u = SEScenario.AddTroops(g, 0, 3, 4, 0, 10)
        g.Data.SFTypeObj(0).Weight = 100
        g.Data.RuleVar(851) = 0
        g.Data.RuleVar(852) = 1
        g.Data.RuleVar(949) = 1
        g.Data.RegimeObj(0).RegimeSlot(0) = 100
        g.ProcessingObj.DoTransfer(1, u, 0, g.Data.UnitObj(1).SFList(0), 5)
        Assert.Equal(95, g.Data.RegimeObj(0).RegimeSlot(0))
        Assert.Equal(5, g.Data.SFObj(g.Data.UnitObj(1).SFList(0)).Qty)
    End Sub

    ''' <summary>
    ''' The logistics run's automatic reinforcement (LIS_UnitAutoReinforce): a unit on its SHQ's hex
    ''' (HQ 0 at 1,4, historical type 8) has 4 of the 10 infantry its template (PreDef 1) holds.
    ''' The SHQ may spend none of its points (no LIS instructions), yet on its own hex it hands
    ''' over its infantry free of charge, though a carrier weighs 5 (Weight2).
    ''' </summary>
    <Fact>
    Public Sub AutoReinforcementFeedsAUnitOnTheShqHexWithoutBudget()
        Dim g As GameClass = MakeScenario()
        Dim d As DataClass = g.Data
        Dim u, t, sl As Integer

        d.Designer = "200"
        d.HistoricalUnitObj(d.UnitObj(0).Historical).Type = 8
        d.PeopleObj(0).tv1 = 1
        d.SFTypeObj(0).Weight2 = 5
        ' The SHQ access list (RuleVar 412): code 0, open, for the infantry of regime 0.
        d.AddStringList()
        sl = d.StringListCounter
        d.StringListObj(sl).ID = 9412
        d.StringListObj(sl).AddCol(0, "sftype")
        d.StringListObj(sl).AddCol(1, "regime")
        d.StringListObj(sl).AddCol(2, "access")
        d.StringListObj(sl).AddRowWithData(d.SFTypeObj(0).Id.ToString, d.RegimeObj(0).id.ToString, "0")
        d.RuleVar(412) = 9412
        t = SEScenario.AddTroops(g, 0, 0, 0, 0, 10)
        d.UnitObj(t).PreDef = 1
        u = SEScenario.AddTroops(g, 0, 1, 4, 0, 4)
        d.UnitObj(u).HQ = 0
        d.HistoricalUnitObj(d.UnitObj(u).Historical).SubParts(0) = 1
        d.MapObj(0).HexObj(1, 4).LISpoints(6) = 50
        ' As LoadGameNow leaves a loaded game.
        g.HandyFunctionsObj.RedimTempValueSpecial(0)
        g.ProcessingObj.LIS_UnitAutoReinforce()
        ' The 6 missing come from the SHQ's 10 (a subformation of their own in the unit).
        Assert.Equal(4, d.SFObj(d.UnitObj(0).SFList(0)).Qty)
        Assert.Equal(6, d.SFObj(d.UnitObj(u).SFList(1)).Qty)
    End Sub

    ''' <summary>
    ''' The supply source pass starts the turn's count of what each unit receives afresh: with no
    ''' source to draw on, unit 1 of regime 0 received nothing this turn, whatever it got the turn
    ''' before.
    ''' </summary>
    <Fact>
    Public Sub SupplySourcePassCountsOnlyThisTurnsDeliveries()
        Dim g As GameClass = MakeScenario()
        g.Data.UnitObj(1).SupplyIn = 40
        g.Data.UnitObj(1).FuelReceived = 15
        g.ProcessingObj.DoSupplyBaseSystem(False, False, False, False, True)
        Assert.Equal(0, g.Data.UnitObj(1).SupplyIn)
        Assert.Equal(0, g.Data.UnitObj(1).FuelReceived)
    End Sub

    ''' <summary>
    ''' The logistics network's asset pull (LIS_SetNetwork): an asset of regime 0's zone on (3, 2),
    ''' of a type worth 7 with a divider of 2 in column 32 of the asset type list, pulls
    ''' Floor(7 / 2) x 100 = 300 points to its hex.
    ''' </summary>
    <Fact>
    Public Sub AssetPullIsTheAssetTypesValueOverItsDivider()
        Dim g As GameClass = MakeScenario()
        Dim types As StringListClass = SEScenario.List(g, 144)
        Dim c As Integer
        For c = 30 To 32
            types.AddCol(c, "c" & c.ToString)
        Next
        types.AddRowWithData("1", "", "7", "", "", "1")
        types.Data(0, 32) = "2"
        SEScenario.List(g, 123).AddRowWithData("1", "Zone", "", "", "", "", g.Data.LocObj(0).ID.ToString, "", g.Data.RegimeObj(0).id.ToString)
        SEScenario.List(g, 148).AddRowWithData("1", "1", "1", "3", "2", "0")
        g.Data.Designer = "100"
        ' As LoadGameNow leaves a loaded game.
        g.HandyFunctionsObj.RedimTempValue(9999)
        g.HandyFunctionsObj.RedimTempCameFrom()
        g.HandyFunctionsObj.RedimTempValueSpecial(0)

        g.ProcessingObj.LIS_SetNetwork(False)

        Assert.Equal(300, g.Data.MapObj(0).HexObj(3, 2).LISpull(1))
    End Sub

    ''' <summary>
    ''' A human regime's logistics removal along a sea path (the cached path, naval cost divider 4):
    ''' 7 points over the step from the sea hex (3, 4) to the land hex (2, 4) cost Floor(7 / 4) = 1
    ''' there, the remainder's extra point not drawn.
    ''' </summary>
    <Fact>
    Public Sub SeaStepRemovesThePointsOverTheDividerRoundedDown()
        Dim g As GameClass = MakeScenario()
        Dim d As DataClass = g.Data
        Dim c As Coordinate
        d.Designer = "200"
        d.AddLandscapeType()
        d.LandscapeTypeObj(2).IsSea = True
        d.MapObj(0).HexObj(3, 4).LandscapeType = 2
        d.MapObj(0).HexObj(2, 4).LISpoints(6) = 100
        g.HandyFunctionsObj.RedimTempCameFrom()
        c.x = 2
        c.y = 4
        c.onmap = True
        g.EditObj.TempCameFrom(0).Value(3, 4) = c
        g.ProcessingObj.SEuseMidcore = True
        ' The first roll of this seed (72) is the extra point's threshold, the second (81) misses it.
        DrawMod.RandyNumber = New Random(0)

        g.ProcessingObj.LIS_RemovePointsFromTrajectory(3, 4, 7, -1, 4, 1)

        Assert.Equal(99, d.MapObj(0).HexObj(2, 4).LISpoints(6))
    End Sub

End Class
