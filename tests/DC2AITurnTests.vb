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
