''' <summary>
''' The DC2 AI's military turn as the game loop plays it for an AI regime under UseAI 2 (see
''' CombatTests.vb for the war): the regime's sand table gives its fronts, and each front's theater
''' moves and attacks on the map.
''' </summary>
Public Class DC2AITurnTests

    ''' <summary>
    ''' North (AI, UseAI 2, supply source on 1,2) has corps rows on y = 1, 4, ...: per row a
    ''' 1-strong South unit on (ex,y) (unit 3 * row), a corps HQ on (1,y) and a 12-strong unit under
    ''' it on (ux,y) (unit 3 * row + 2). South's troops (type 1) do no harm, so no North troop
    ''' falls in a battle. Returns the game loop screen, ready for North's turn.
    ''' </summary>
    Private Function MakeFront(ByVal g As GameClass, ByVal ux As Integer, ByVal ex As Integer, ByVal rows As Integer) As GameLoopScreenClass2
        Dim hq, unr, i As Integer
        g.Data.AddSFType()
        g.Data.SFTypeObj(1).PowerPts = 5
        SEScenario.List(g, 228).AddRowWithData("1", "", "", "", "", g.Data.SFTypeObj(1).Id.ToString)
        For i = 0 To rows - 1
            ' Sand areas are keyed by HQ unit number, 0 meaning none: the HQ must not be unit 0.
            SEScenario.AddTroops(g, 1, ex, 1 + 3 * i, 1, 1)
            hq = SEScenario.AddTroops(g, 0, 1, 1 + 3 * i, 0, 1)
            g.Data.UnitObj(hq).IsHQ = True
            g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Type = 5
            unr = SEScenario.AddTroops(g, 0, ux, 1 + 3 * i, 0, 12)
            g.Data.UnitObj(unr).HQ = hq
        Next
        g.Data.SFTypeObj(0).PowerPts = 5
        For i = 0 To 99
            g.Data.LandscapeTypeObj(0).MoveCost(i) = 30
        Next
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        g.Data.AddLoc(1, 2, 0)
        g.Data.MapObj(0).HexObj(1, 2).Location = 0
        g.Data.UseAI = 2
        g.Data.RegimeObj(0).AI = True
        g.Data.InTurn = False
        g.HandyFunctionsObj.RedimTempValue(9999)
        Return New GameLoopScreenClass2(g, g.FormRef, True)
    End Function

    ''' <summary>
    ''' A front line: Amber (regime 0, human) against Cobalt (regime 1, AI under UseAI 2) on
    ''' 15 x 9 hexes, Cobalt holding x 7 and up, every hex 10 AP. Cobalt: a depot HQ (historical type
    ''' 8) on its supply city at 12,3, a corps HQ (historical type 5) under it on 12,4 and two
    ''' 12-strong units under the corps on 7,3 and 7,4 (units 5 and 6), two hexes from Amber's two
    ''' 3-strong units on 5,3 and 5,4 (units 1 and 2); Amber's HQ is on 1,3 (unit 0). Amber's troop
    ''' type does no harm. With reserve a third unit of the corps waits behind on 13,7 (unit 7).
    ''' The loop has started the game and waits for Amber's login.
    ''' </summary>
    Private Sub MakeCobaltFront(ByVal g As GameClass, ByVal reserve As Boolean)
        Dim hq, depot, corps, unr, i As Integer
        g.Data.RegimeObj(0).Name = "Amber"
        g.Data.RegimeObj(1).Name = "Cobalt"
        g.Data.AddSFType()
        g.Data.SFTypeObj(1).PowerPts = 10
        SEScenario.List(g, 228).AddRowWithData("1", "", "", "", "", g.Data.SFTypeObj(1).Id.ToString)
        g.Data.SFTypeObj(0).PowerPts = 10
        g.Data.SFTypeObj(0).AttackPower(0) = 30
        For i = 0 To 99
            g.Data.LandscapeTypeObj(0).MoveCost(i) = 10
        Next
        hq = SEScenario.AddTroops(g, 0, 1, 3, 1, 1)
        g.Data.UnitObj(hq).IsHQ = True
        For i = 3 To 4
            unr = SEScenario.AddTroops(g, 0, 5, i, 1, 3)
            g.Data.UnitObj(unr).HQ = hq
        Next
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        g.Data.AddLoc(12, 3, 0)
        g.Data.MapObj(0).HexObj(12, 3).Location = 0
        depot = SEScenario.AddTroops(g, 1, 12, 3, 0, 1)
        g.Data.UnitObj(depot).IsHQ = True
        g.Data.HistoricalUnitObj(g.Data.UnitObj(depot).Historical).Type = 8
        g.Data.LocObj(0).HQ = depot
        corps = SEScenario.AddTroops(g, 1, 12, 4, 0, 1)
        g.Data.UnitObj(corps).IsHQ = True
        g.Data.UnitObj(corps).HQ = depot
        g.Data.HistoricalUnitObj(g.Data.UnitObj(corps).Historical).Type = 5
        ' The supply of an HQ under an HQ reads the part of its historical unit it was made from.
        g.Data.UnitObj(corps).HistoricalSubPart = 0
        For i = 3 To 4
            unr = SEScenario.AddTroops(g, 1, 7, i, 0, 12)
            g.Data.UnitObj(unr).HQ = corps
        Next
        If reserve Then
            unr = SEScenario.AddTroops(g, 1, 13, 7, 0, 12)
            g.Data.UnitObj(unr).HQ = corps
        End If
        g.Data.UseAI = 2
        g.Data.RegimeObj(1).AI = True
        g.Data.Round = 0
        g.HandyFunctionsObj.RedimTempValue(9999)
        Call New GameLoopScreenClass2(g, g.FormRef, True).HandleTimer()
    End Sub

    ''' <summary>
    ''' Amber ends its turn: the loop the play screen's END TURN opens plays Cobalt's AI turn.
    ''' </summary>
    Private Function PlayAiTurn(ByVal g As GameClass) As GameLoopScreenClass2
        Dim scr As New GameLoopScreenClass2(g, g.FormRef, True)
        g.Data.InTurn = True
        scr.HandleTimer()
        Return scr
    End Function

    ''' <summary>
    ''' Five rounds of that front line with a unit in reserve and troops that kill what they hit:
    ''' the reserve front moves the unit up by the troop type SetTemp gives it, and the corps front
    ''' attacks on after its battles have killed Amber's troops.
    ''' </summary>
    <Fact>
    Public Sub AiTurnsPlayFiveRounds()
        Dim g As GameClass = SEScenario.MakeWar(14, 8)
        Dim r As Integer
        MakeCobaltFront(g, True)
        g.Data.SFTypeObj(0).KillPercent = 100

        For r = 1 To 5
            PlayAiTurn(g).HandleTimer()
        Next

        Assert.Equal(6, g.Data.Round)
    End Sub

    ''' <summary>
    ''' The sand table is set up on fuzzy owners; the AI turn gives the real owners back: no hex
    ''' behind Cobalt's line changes hands.
    ''' </summary>
    <Fact>
    Public Sub AiTurnLeavesTheRealOwners()
        Dim g As GameClass = SEScenario.MakeWar(14, 8)
        Dim x, y As Integer
        MakeCobaltFront(g, False)

        PlayAiTurn(g)

        Assert.False(g.HandyFunctionsObj.FuzzyOwnerOn)
        For x = 7 To 14
            For y = 0 To 8
                Assert.True(g.Data.MapObj(0).HexObj(x, y).Regime = 1, x & "," & y & " is regime " & g.Data.MapObj(0).HexObj(x, y).Regime)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each corps unit closes in on one of Amber's weak units and attacks it, also the unit whose
    ''' theater first tries an empty hex it finds no moves for.
    ''' </summary>
    <Fact>
    Public Sub AiTurnAttacksBothWeakUnits()
        Dim g As GameClass = SEScenario.MakeWar(14, 8)
        MakeCobaltFront(g, False)

        PlayAiTurn(g)

        Assert.True(g.Data.UnitObj(5).DidAttack, "unit 5 did not attack")
        Assert.True(g.Data.UnitObj(6).DidAttack, "unit 6 did not attack")
    End Sub

    ''' <summary>
    ''' A unit four hexes from the enemy: North's first AI turn sets up its sand table and the
    ''' unit's front moves it towards the enemy.
    ''' </summary>
    <Fact>
    Public Sub AiTurnMovesAUnitTowardsTheEnemy()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim scr As GameLoopScreenClass2 = MakeFront(g, 2, 6, 1)

        scr.HandleTimer()

        Assert.NotNull(g.Data.RegimeObj(0).sandAI)
        Assert.True(g.Data.UnitObj(2).X > 2, "the unit stayed on " & g.Data.UnitObj(2).X)
    End Sub

    ''' <summary>
    ''' A strong unit next to a weak enemy: the attacking front's theater attacks it, the battle
    ''' kills it and the unit moves into the taken hex.
    ''' </summary>
    <Fact>
    Public Sub AiTurnAttacksTheEnemyFacingIt()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim scr As GameLoopScreenClass2 = MakeFront(g, 4, 5, 1)
        g.Data.SFTypeObj(0).AttackPower(0) = 200
        g.Data.SFTypeObj(0).HitPoints(0) = 200
        g.Data.SFTypeObj(0).KillPercent = 100

        scr.HandleTimer()

        Assert.Equal(1, g.Data.UnitCounter)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(5, 1).Regime)
        Assert.Equal(0, g.Data.UnitObj(g.Data.MapObj(0).HexObj(5, 1).UnitList(0)).Regime)
    End Sub

    ''' <summary>
    ''' Two corps fronts, both regimes AI: the game is saved after North's first turn and loaded
    ''' again, and over three more rounds North's loaded sand table is kept and brought up to date
    ''' (ReSetup) each turn while its units close in on the enemy.
    ''' </summary>
    <Fact>
    Public Sub AiTurnsAfterLoadKeepTheSandTable()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim scr As GameLoopScreenClass2 = MakeFront(g, 2, 6, 2)
        Dim file As String = Path.Combine(Path.GetTempPath(), "dc2turn_" & Guid.NewGuid().ToString("N") & ".se1")
        Dim sand As SandAIClass
        g.Data.RegimeObj(1).AI = True
        scr.HandleTimer()
        g.Data.serialize(file)
        g.Data = DataClass.deserialize(file)
        System.IO.File.Delete(file)
        sand = g.Data.RegimeObj(0).sandAI
        Assert.NotNull(sand)

        Do While g.Data.Round < 4
            scr.HandleTimer()
        Loop
        scr.HandleTimer()

        Assert.Same(sand, g.Data.RegimeObj(0).sandAI)
        Assert.True(g.Data.UnitObj(2).X > 3, "unit 2 on " & g.Data.UnitObj(2).X)
        Assert.True(g.Data.UnitObj(5).X > 3, "unit 5 on " & g.Data.UnitObj(5).X)
    End Sub

End Class
