<Collection("Data")>
Public Class HandyFunctionsTests

    ' Neighbours on a 25x25 map (columns and rows 0 to 25): even columns sit half a hex higher,
    ' a hex off the map is not on it, and with MapLoop x wraps around while y never does.
    <Fact>
    Public Sub HexNeighbourKeepsToTheMapAndWrapsOnlyXOnALoopingMap()
        Dim g As GameClass = DataTests.Game()
        Dim h As HandyFunctionsClass
        Dim c As Coordinate
        g.Data = New DataClass(25, 25, True)
        h = g.HandyFunctionsObj
        c = h.HexNeighbour(4, 4, 0, 2)
        Assert.True(c.onmap) : Assert.Equal(5, c.x) : Assert.Equal(3, c.y)
        c = h.HexNeighbour(5, 4, 0, 2)
        Assert.True(c.onmap) : Assert.Equal(6, c.x) : Assert.Equal(4, c.y)
        c = h.HexNeighbour(5, 4, 0, 5)
        Assert.True(c.onmap) : Assert.Equal(4, c.x) : Assert.Equal(5, c.y)
        Assert.False(h.HexNeighbour(0, 0, 0, 1).onmap)
        Assert.False(h.HexNeighbour(0, 5, 0, 5).onmap)
        Assert.False(h.HexNeighbour(25, 25, 0, 3).onmap)
        g.Data.MapObj(0).MapLoop = True
        c = h.HexNeighbour(0, 5, 0, 5)
        Assert.True(c.onmap) : Assert.Equal(25, c.x) : Assert.Equal(5, c.y)
        c = h.HexNeighbour(25, 5, 0, 3)
        Assert.True(c.onmap) : Assert.Equal(0, c.x) : Assert.Equal(6, c.y)
        Assert.False(h.HexNeighbour(0, 0, 0, 6).onmap)
        Assert.False(h.HexNeighbour(3, 25, 0, 4).onmap)
    End Sub

    ' Distance agrees with HexNeighbour (every neighbour on the map is 1 away, the hex itself 0),
    ' counts steps along a line, and takes the short way round a looping map.
    <Fact>
    Public Sub DistanceMatchesNeighboursAndTakesTheShortWayRoundALoop()
        Dim g As GameClass = DataTests.Game()
        Dim h As HandyFunctionsClass
        Dim c As Coordinate
        Dim x, y, dir As Integer
        g.Data = New DataClass(25, 25, True)
        h = g.HandyFunctionsObj
        For x = 0 To 3
            For y = 0 To 3
                Assert.Equal(0, h.Distance(x, y, 0, x, y, 0))
                For dir = 1 To 6
                    c = h.HexNeighbour(x, y, 0, dir)
                    If c.onmap Then Assert.Equal(1, h.Distance(x, y, 0, c.x, c.y, 0))
                Next
            Next
        Next
        Assert.Equal(3, h.Distance(2, 2, 0, 2, 5, 0))
        Assert.Equal(4, h.Distance(0, 0, 0, 4, 2, 0))
        Assert.Equal(25, h.Distance(0, 5, 0, 25, 5, 0))
        g.Data.MapObj(0).MapLoop = True
        Assert.Equal(1, h.Distance(0, 5, 0, 25, 5, 0))
        Assert.Equal(2, h.Distance(24, 5, 0, 0, 5, 0))
    End Sub

    ' A string list is found by its id, not its slot: after the first list is removed the second
    ' moves to slot 0 and keeps its id; a removed or unknown id gives -1.
    <Fact>
    Public Sub GetStringListByIDFindsTheSlotOfAnId()
        Dim g As GameClass = DataTests.Game()
        Dim firstId, secondId As Integer
        g.Data = New DataClass(25, 25, True)
        g.Data.AddStringList()
        g.Data.AddStringList()
        firstId = g.Data.StringListObj(0).ID
        secondId = g.Data.StringListObj(1).ID
        Assert.NotEqual(firstId, secondId)
        Assert.Equal(1, g.HandyFunctionsObj.GetStringListByID(secondId))
        g.Data.RemoveStringList(0)
        Assert.Equal(0, g.HandyFunctionsObj.GetStringListByID(secondId))
        Assert.Equal(-1, g.HandyFunctionsObj.GetStringListByID(firstId))
    End Sub

    ' Loading as the windows call it: a zipped save named by Data.LoadGame is loaded by LoadGameNow,
    ' which replaces game.Data and leaves the saved file in place.
    <Fact>
    Public Sub LoadGameNowLoadsTheSaveNamedByLoadGame()
        Dim g As GameClass = DataTests.Game()
        Dim d As DataClass = DataTests.MakeScenario(g)
        Dim file As String = Path.Combine(Path.GetTempPath(), "tdata_loadgamenow.se1")
        d.Name = "Saved one"
        d.serialize(file)
        g.HandyFunctionsObj.ZipFile(file)
        g.Data = New DataClass(25, 25, True)
        g.Data.LoadGame = file
        g.HandyFunctionsObj.LoadGameNow()
        Assert.True(System.IO.File.Exists(file))
        System.IO.File.Delete(file)
        Assert.Equal("Saved one", g.Data.Name)
        Assert.Equal("", g.Data.LoadGame)
        Assert.Equal(1, g.Data.RegimeCounter)
        Assert.Equal(1, g.Data.UnitObj(0).Regime)
        Assert.NotNull(g.DC2AIObj)
    End Sub

    ' A minor in slot 1 that lost its last zone to the regime in slot 2 is removed: the slots
    ' above it move down one, so the new owner handed back is 1, the same regime as Turn.
    <Fact>
    Public Sub RemoveRegimeHandsBackTheNewOwnersShiftedNumber()
        Dim g As GameClass = PoliticsTests.Scenario()
        Dim owner As Integer
        g.Data.AddRegime()
        g.Data.Turn = 2
        owner = g.EventRelatedObj.Helper_RemoveRegime(1, 2)
        Assert.Equal(1, g.Data.RegimeCounter)
        Assert.Equal(1, g.Data.Turn)
        Assert.Equal(1, owner)
    End Sub

    ' Money against goods is measured each round from round 2 on: a rise takes up to 3% of the
    ' treasuries once, and the next round, with nothing changed since, is measured against that
    ' round, so the treasuries are not cut again.
    <Fact>
    Public Sub MonetaryConstantComparesEachRoundWithTheRoundBefore()
        Dim g As GameClass = PoliticsTests.Scenario()
        Dim keys As StringListClass = PoliticsTests.SL(g, "SE_Data", 160)
        Dim treasury As StringListClass = PoliticsTests.SL(g, "SE_Trade", 252)
        PoliticsTests.SL(g, "SE_Data", 123).AddRowWithData("1")
        PoliticsTests.SL(g, "SE_Data", 156).AddRowWithData("50", "", "0")
        PoliticsTests.SL(g, "SE_Data", 156).AddRowWithData("51", "", "0")
        keys.AddRowWithData("1", "pop", "1000")
        keys.AddRowWithData("1", "popCredits", "1000")
        treasury.AddRowWithData("7", "1000")
        g.Data.Round = 2
        g.EventRelatedObj.MonetaryConstant()
        keys.SetData2(0, "1", 1, "popCredits", 2, "1500")
        g.Data.Round = 3
        g.EventRelatedObj.MonetaryConstant()
        Assert.Equal("970", treasury.GetData(0, 7, 1))
        g.Data.Round = 4
        g.EventRelatedObj.MonetaryConstant()
        Assert.True(CInt(treasury.GetData(0, 7, 1)) >= 970)
    End Sub

End Class
