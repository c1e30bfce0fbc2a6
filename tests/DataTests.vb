Public Class DataTests

    Friend Shared Function Game() As GameClass
        Return TestGame.MakeGame()
    End Function

    ' A blank 25x25 scenario built through DataClass's own calls: two regimes, one SF
    ' type and a unit of regime 1 holding one SF of that type on hex (3, 4).
    Friend Shared Function MakeScenario(g As GameClass) As DataClass
        Dim d As New DataClass(25, 25, True)
        Dim u, sf As Integer
        g.Data = d
        d.AddRegime()
        d.AddRegime()
        d.RegimeObj(0).Name = "Red"
        d.RegimeObj(1).Name = "Blue"
        d.AddSFType()
        d.SFTypeObj(0).Name = "Rifles"
        u = d.AddUnit(3, 4, 0)
        d.UnitObj(u).Regime = 1
        d.UnitObj(u).Name = "1st"
        sf = d.AddSF(u)
        d.SFObj(sf).Type = 0
        d.SFObj(sf).Qty = 5
        d.MapObj(0).HexObj(3, 4).Regime = 1
        Return d
    End Function

    ' The program's save path (serialize, ZipFile) and load path (Unzip, deserialize).
    <Fact>
    Public Sub NewScenarioSavesAsSe1AndLoadsBackEqual()
        Dim g As GameClass = Game()
        Dim d As DataClass = MakeScenario(g)
        Dim file As String = Path.Combine(Path.GetTempPath(), "tdata_roundtrip.se1")
        Dim l As DataClass
        Dim head As Byte()
        d.serialize(file)
        g.HandyFunctionsObj.ZipFile(file)
        head = System.IO.File.ReadAllBytes(file)
        Assert.Equal(AscW("P"), CInt(head(0)))
        Assert.Equal(AscW("K"), CInt(head(1)))
        g.HandyFunctionsObj.Unzip(file)
        l = DataClass.deserialize(file)
        System.IO.File.Delete(file)
        Assert.Equal(7, l.Product)
        Assert.Equal(25, l.MapObj(0).MapWidth)
        Assert.Equal(25, l.MapObj(0).MapHeight)
        Assert.Equal(1, l.RegimeCounter)
        Assert.Equal("Blue", l.RegimeObj(1).Name)
        Assert.Equal(d.RegimeObj(1).id, l.RegimeObj(1).id)
        Assert.Equal(0, l.SFTypeCounter)
        Assert.Equal("Rifles", l.SFTypeObj(0).Name)
        Assert.Equal(0, l.UnitCounter)
        Assert.Equal("1st", l.UnitObj(0).Name)
        Assert.Equal(1, l.UnitObj(0).Regime)
        Assert.Equal(3, l.UnitObj(0).X)
        Assert.Equal(4, l.UnitObj(0).Y)
        Assert.Equal(0, l.UnitObj(0).SFList(0))
        Assert.Equal(5, l.SFObj(0).Qty)
        Assert.Equal(0, l.MapObj(0).HexObj(3, 4).UnitList(0))
        Assert.Equal(1, l.MapObj(0).HexObj(3, 4).Regime)
    End Sub

    ' Load refusal: DataClass.New(info, context) refuses a file whose Product is not 7 with a MsgBox
    ' and End, which would block and then stop the test process, so that call is not reached
    ' here. What is tested is what decides it: a save without SuperAdminRights stamps Product 7
    ' (so every file the program writes passes), and with SuperAdminRights the Product of the
    ' data is kept in the file and the check is passed by on load.
    <Fact>
    Public Sub SaveStampsProduct7UnlessSuperAdminWhoLoadsAnyProduct()
        Dim g As GameClass = Game()
        Dim d As DataClass = MakeScenario(g)
        Dim file As String = Path.Combine(Path.GetTempPath(), "tdata_product.se1")
        Dim l As DataClass
        d.Product = 6
        d.serialize(file)
        Assert.Equal(7, DataClass.deserialize(file).Product)
        g.SuperAdminRights = True
        d.Product = 6
        d.serialize(file)
        l = DataClass.deserialize(file)
        System.IO.File.Delete(file)
        Assert.Equal(6, l.Product)
        Assert.Equal("Blue", l.RegimeObj(1).Name)
    End Sub

    ' Loading as the windows do (LoadGameNow): a game in progress with what a save holds (the
    ' libraries and their string lists, events, units, historical units, a location, an item type
    ' and an action card) loads back. A file whose object is of a type from outside the game is
    ' refused as a damaged file is, with a SerializationException and game.Data left as it was.
    <Fact>
    Public Sub LoadGameNowTakesTheGamesOwnTypesAndRefusesOthersAsDamaged()
        Dim g As GameClass = SEScenario.MakeWar(10, 6)
        Dim file As String = Path.Combine(Path.GetTempPath(), "tdata_types.se1")
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim kept As DataClass
        SEScenario.AddTroops(g, 1, 7, 2, 0, 5)
        g.Data.AddLocType()
        g.Data.AddLoc(2, 2, 0)
        g.Data.AddItemType()
        g.Data.AddActionCard()
        g.Data.ActionCardObj(0).Title = "Rally"
        g.Data.Round = 3
        g.Data.serialize(file)
        g.HandyFunctionsObj.ZipFile(file)
        g.Data = New DataClass(25, 25, True)
        g.Data.LoadGame = file
        g.HandyFunctionsObj.LoadGameNow()
        Assert.Equal(3, g.Data.Round)
        Assert.Equal("South", g.Data.RegimeObj(1).Name)
        Assert.Equal(7, g.Data.UnitObj(0).X)
        Assert.Equal(0, g.Data.LocCounter)
        Assert.Equal("Rally", g.Data.ActionCardObj(0).Title)
        Assert.Equal("SE_Trade", g.Data.LibraryObj(1).name)
        Assert.Equal("37", SEScenario.List(g, 156).Data(0, 0))

        kept = g.Data
        System.IO.File.WriteAllBytes(file, New Byte() {0, 1, 0, 0, 0, 255, 255, 255})
        g.Data.LoadGame = file
        Assert.Throws(Of System.Runtime.Serialization.SerializationException)(Sub() g.HandyFunctionsObj.LoadGameNow())
        Assert.Same(kept, g.Data)
        Using s As New FileStream(file, FileMode.Create)
            bf.Serialize(s, New List(Of String)({"Red", "Blue"}))
        End Using
        g.HandyFunctionsObj.ZipFile(file)
        g.Data.LoadGame = file
        Assert.Throws(Of System.Runtime.Serialization.SerializationException)(Sub() g.HandyFunctionsObj.LoadGameNow())
        Assert.Same(kept, g.Data)
        System.IO.File.Delete(file)
        System.IO.File.Delete(Path.Combine(Path.GetTempPath(), "loadgame_tdata_types.se1"))
    End Sub

    ' The block that guards data changes between threads (DataClass and CustomBitmapClass share
    ' it): while one thread holds it, another thread's ThreadBlock waits until ThreadRelease.
    <Fact>
    Public Sub ThreadBlockHoldsOffAnotherThreadUntilReleased()
        Dim g As GameClass = Game()
        Dim started As New System.Threading.ManualResetEvent(False)
        Dim entered As New System.Threading.ManualResetEvent(False)
        Dim other As System.Threading.Thread
        g.Data.ThreadBlock()
        other = New System.Threading.Thread(Sub()
                                                started.Set()
                                                g.CustomBitmapObj.ThreadBlock()
                                                entered.Set()
                                                g.CustomBitmapObj.ThreadRelease()
                                            End Sub)
        other.Start()
        Assert.True(started.WaitOne(5000))
        Assert.False(entered.WaitOne(300))
        g.Data.ThreadRelease()
        Assert.True(entered.WaitOne(5000))
        other.Join()
    End Sub

    ' Removing a regime removes its units, and the units, hexes, relations and per-regime hex
    ' data of the later regimes move down one number.
    <Fact>
    Public Sub RemoveRegimeRenumbersWhatLaterRegimesOwn()
        Dim g As GameClass = Game()
        Dim d As DataClass = MakeScenario(g)
        Dim u As Integer
        d.AddRegime()
        d.RegimeObj(2).Name = "Green"
        d.RegimeObj(0).RegimeRel(2) = 1
        u = d.AddUnit(5, 5, 0)
        d.UnitObj(u).Regime = 2
        d.MapObj(0).HexObj(5, 5).Regime = 2
        d.MapObj(0).HexObj(5, 5).HasSeen(2) = 7
        d.RemoveRegime(1)
        Assert.Equal(1, d.RegimeCounter)
        Assert.Equal("Green", d.RegimeObj(1).Name)
        Assert.Equal(1, d.RegimeObj(0).RegimeRel(1))
        Assert.Equal(1, d.RegimeObj(0).RegimeRel.GetUpperBound(0))
        Assert.Equal(0, d.UnitCounter)
        Assert.Equal(1, d.UnitObj(0).Regime)
        Assert.Equal(-1, d.MapObj(0).HexObj(3, 4).UnitCounter)
        Assert.Equal(-1, d.MapObj(0).HexObj(3, 4).Regime)
        Assert.Equal(0, d.MapObj(0).HexObj(5, 5).UnitList(0))
        Assert.Equal(1, d.MapObj(0).HexObj(5, 5).Regime)
        Assert.Equal(7, d.MapObj(0).HexObj(5, 5).HasSeen(1))
        Assert.Equal(1, d.MapObj(0).HexObj(5, 5).RegimeCount)
    End Sub

    ' Removing an SF type removes its SFs from their units and renumbers the SFs of later types.
    <Fact>
    Public Sub RemoveSFTypeRemovesItsSFsAndRenumbersLaterTypes()
        Dim g As GameClass = Game()
        Dim d As DataClass = MakeScenario(g)
        Dim sf As Integer
        d.AddSFType()
        d.SFTypeObj(1).Name = "Tanks"
        sf = d.AddSF(0)
        d.SFObj(sf).Type = 1
        d.SFObj(sf).Qty = 2
        d.RemoveSFType(0)
        Assert.Equal(0, d.SFTypeCounter)
        Assert.Equal("Tanks", d.SFTypeObj(0).Name)
        Assert.Equal(0, d.SFCounter)
        Assert.Equal(0, d.SFObj(0).Type)
        Assert.Equal(2, d.SFObj(0).Qty)
        Assert.Equal(0, d.UnitObj(0).SFCount)
        Assert.Equal(0, d.UnitObj(0).SFList(0))
    End Sub

    ' Removing a historical unit clears the units that pointed at it and renumbers the others.
    <Fact>
    Public Sub RemoveHistoricalUnitFixesUnitReferences()
        Dim g As GameClass = Game()
        Dim d As DataClass = MakeScenario(g)
        Dim u As Integer
        d.AddHistoricalUnit()
        d.AddHistoricalUnit()
        d.HistoricalUnitObj(1).Name = "Second"
        d.UnitObj(0).Historical = 0
        u = d.AddUnit(6, 6, 0)
        d.UnitObj(u).Regime = 1
        d.UnitObj(u).Historical = 1
        d.RemoveHistoricalUnit(0)
        Assert.Equal(0, d.HistoricalUnitCounter)
        Assert.Equal("Second", d.HistoricalUnitObj(0).Name)
        Assert.Equal(-1, d.UnitObj(0).Historical)
        Assert.Equal(0, d.UnitObj(1).Historical)
    End Sub

    ' A new item type (a new model makes one during play) keeps the production already recorded.
    <Fact>
    Public Sub AddItemTypeKeepsTheRecordedProduction()
        Dim g As GameClass = Game()
        Dim d As DataClass = MakeScenario(g)
        d.AddItemType()
        d.RegimeObj(1).SProd(0, 0) = 7
        d.AddItemType()
        Assert.Equal(7, d.RegimeObj(1).SProd(0, 0))
    End Sub

    ' Helper_AutoBudget (turn budget dispersal) for a regime without top-level budget rows: an
    ' empty weight list totals 0, and adding points to no entries never reaches 100.
    <Fact>
    Public Sub AutoBudgetWithoutBudgetRowsEnds()
        Dim g As GameClass = PoliticsTests.Scenario()
        Dim t As New System.Threading.Thread(Sub() g.EventRelatedObj.Helper_AutoBudget())
        t.IsBackground = True
        t.Start()
        Assert.True(t.Join(20000))
    End Sub

    ' Helper_MakeOpenDecisions handles every pending row (SE_Present 79) and then empties the
    ' list, the last row too, so no row is handled again next turn.
    <Fact>
    Public Sub OpenDecisionsEmptyThePendingList()
        Dim g As GameClass = PoliticsTests.Scenario()
        Dim pending As StringListClass = PoliticsTests.SL(g, "SE_Present", 79)
        pending.AddRowWithData("1")
        pending.AddRowWithData("2")
        g.EventRelatedObj.Helper_MakeOpenDecisions()
        Assert.Equal(-1, pending.Length)
    End Sub

    ' A script item of kind 5 (an inputted word) gives its text: the word is set in a temp string
    ' as a script line sets it.
    <Fact>
    Public Sub InputtedWordInAScriptLineIsTakenAsText()
        Dim g As GameClass = EventTests.Game()
        Dim ev As Integer = EventTests.NewEvent(g, "word")
        EventTests.SetVar(g, ev, 7, 3, 1, "Hello", 5)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal("Hello", g.Data.RealTempString(3))
    End Sub

    ' The corporate turn (HardcodedSet 39) of a regime that holds no zone with population stores
    ' an average zone control of 0, not the conversion of 0 / 0.
    <Fact>
    Public Sub CorporateTurnWithoutZonePopulationStoresControl0()
        Dim g As GameClass = PoliticsTests.Scenario()
        EventTests.NewList(g, 60, g.Data.FindLibrary("SE_Data"), 298)
        PoliticsTests.SL(g, "SE_Data", 210).SetData2(0, "1", 1, "corp_control", 2, "25", True)
        g.EventRelatedObj.ExecHardcodedSet(39, 1, 0, 0, "")
        Assert.Equal("0", PoliticsTests.SL(g, "SE_Data", 210).GetData2(0, "1", 1, "corp_control", 2))
    End Sub

End Class
