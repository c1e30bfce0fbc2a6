Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Faults found by use, each on the program's own path behind the licence check.
''' </summary>
Public Class FaultTests

    ''' <summary>
    ''' A copy made by Clone (exec 361, exec 303) goes on counting location ids where the original
    ''' stopped.
    ''' </summary>
    <Fact>
    Public Sub CloneKeepsTheLocationIdCounter()
        Dim g As GameClass = TestGame.MakeGame()
        Dim d As DataClass
        g.Data = New DataClass(6, 4, True)
        g.Data.AddLoc(1, 1, 0)
        d = g.Data.Clone()
        d.AddLoc(2, 2, 0)
        Assert.NotEqual(d.LocObj(0).ID, d.LocObj(1).ID)
    End Sub

    ''' <summary>
    ''' QUIT on the scenario menu, clicked while the form's message loop runs, ends that loop as
    ''' closing the main form does.
    ''' </summary>
    <Fact>
    Public Sub QuitOnTheMenuEndsTheMessageLoop()
        Dim f As Form1 = Nothing
        Dim loopContext As SynchronizationContext = Nothing
        Dim failure As Exception = Nothing
        Dim t As Thread
        t = New Thread(Sub()
                           Dim g As GameClass
                           Dim i As Integer
                           Dim quit As Rectangle
                           Try
                               g = TestGame.MakeGame()
                               f = g.FormRef
                               loopContext = SynchronizationContext.Current
                               StartTests.StartedForm(f)
                               g.EditObj.ShowInitialMenu = True
                               f.Screeny = New FirstScreenClass2(g, f, True)
                               For i = 0 To f.Screeny.MouseCounter
                                   If f.Screeny.MouseData(i) = 1002 Then quit = f.Screeny.MouseRect(i)
                               Next
                               AddHandler f.Shown, Sub() StartTests.MouseDown(f, quit.X + 5, quit.Y + 5)
                               Application.Run(f)
                           Catch ex As Exception
                               failure = ex
                           End Try
                       End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(20000) Then
            loopContext.Post(Sub(o) Application.ExitThread(), Nothing)
            t.Join(5000)
            Assert.Fail("the message loop went on after QUIT")
        End If
        If Not IsNothing(failure) Then Throw failure
        Assert.True(f.IsDisposed)
    End Sub

    ''' <summary>
    ''' The dynamic soundtrack (Form1's tick calls dssTimer) plays a track of its group; a change to
    ''' a group without tracks ends it, and regaining the focus does not bring it back.
    ''' </summary>
    <Fact>
    Public Sub SoundtrackStopsWhenItsGroupHasNoTracks()
        Dim g As GameClass = TestGame.MakeGame()
        Dim engine As irrKlang.ISoundEngine
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory & "sound/dss/"
        Dim track As String = dir & "dominant91_1.ogg"
        GC.Collect()
        GC.WaitForPendingFinalizers()
        SoundMod.NOSOUND = False
        SoundMod.InitSound(g.FormRef)
        engine = GetType(SoundMod).GetField("Engine", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllBytes(track, New Byte() {0, 1, 2, 3})
        Try
            g.EditObj.IntroSoundOn = True
            g.EditObj.dssLastDominant = 91
            SoundMod.dssTimer(g.EditObj)
            Assert.True(engine.IsCurrentlyPlaying(track))
            g.EditObj.dssLastDominant = 92
            SoundMod.dssTimer(g.EditObj)
            Assert.False(engine.IsCurrentlyPlaying(track))
            SoundMod.RestartLastBackground(g.EditObj)
            Assert.False(engine.IsCurrentlyPlaying(track))
        Finally
            g.EditObj.dssLastDominant = 0
            SoundMod.dssTimer(g.EditObj)
            SoundMod.STopEventBackground()
            IO.File.Delete(track)
        End Try
    End Sub

    ''' <summary>
    ''' The classic play screen (RuleVar 839 = 0): the unit on 2,4 is selected on the map and given
    ''' Move in the order bar; the mouse over 3,4, one step east, shows that step's cost.
    ''' </summary>
    <Fact>
    Public Sub ClassicMovePreviewShowsTheCostOfAHexInReach()
        Dim g As GameClass = TurnTests.MakeScenario()
        Dim f As Form1 = g.FormRef
        Dim s As PlayScreenClass
        Dim i, m, o As Integer
        Dim w As WindowClass
        g.Data.RuleVar(839) = 0
        g.EditObj.Zoom = 0
        StartTests.StartedForm(f)
        s = New PlayScreenClass(g, f)
        f.Screeny = s
        For i = 0 To s.WindowCounter
            If TypeOf s.WindowList(i) Is MapWindowClass Then m = i
        Next
        ' Hexes are 53 apart and 48 high, odd columns half a hex lower.
        StartTests.MouseDown(f, s.WindowX(m) + 2 * 53 + 32, s.WindowY(m) + 4 * 48 + 24)
        Assert.Equal(1, g.EditObj.UnitSelected)
        For i = 0 To s.WindowCounter
            If TypeOf s.WindowList(i) Is OrderWindowClass Then o = i
        Next
        w = s.WindowList(o)
        For i = 0 To w.SubPartCounter
            If w.SubPartList(i).Descript = "Move the selected unit." Then
                StartTests.MouseDown(f, s.WindowX(o) + w.SubPartX(i) + 10, s.WindowY(o) + w.SubPartY(i) + 10)
                Exit For
            End If
        Next
        Assert.Equal(1, g.EditObj.OrderType)
        StartTests.Raise(f, "OnMouseMove", New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, s.WindowX(m) + 3 * 53 + 32, s.WindowY(m) + 4 * 48 + 48, 0))
        Assert.Equal("Move Cost =  10", g.EditObj.CurrentDescript)
        f.Dispose()
    End Sub

    ''' <summary>
    ''' The same move on the classic play screen by an air unit: a click on 3,4, a hex without a
    ''' location, moves it there.
    ''' </summary>
    <Fact>
    Public Sub ClassicMoveTakesAnAirUnitIntoAHexWithoutALocation()
        Dim g As GameClass = TurnTests.MakeScenario()
        Dim f As Form1 = g.FormRef
        Dim s As PlayScreenClass
        Dim i, m, o As Integer
        Dim w As WindowClass
        g.Data.RuleVar(839) = 0
        g.Data.SFTypeObj(0).Theater = 2
        g.EditObj.Zoom = 0
        StartTests.StartedForm(f)
        s = New PlayScreenClass(g, f)
        f.Screeny = s
        For i = 0 To s.WindowCounter
            If TypeOf s.WindowList(i) Is MapWindowClass Then m = i
            If TypeOf s.WindowList(i) Is OrderWindowClass Then o = i
        Next
        StartTests.MouseDown(f, s.WindowX(m) + 2 * 53 + 32, s.WindowY(m) + 4 * 48 + 24)
        w = s.WindowList(o)
        For i = 0 To w.SubPartCounter
            If w.SubPartList(i).Descript = "Move the selected unit." Then
                StartTests.MouseDown(f, s.WindowX(o) + w.SubPartX(i) + 10, s.WindowY(o) + w.SubPartY(i) + 10)
                Exit For
            End If
        Next
        Assert.Equal(1, g.EditObj.OrderType)
        StartTests.MouseDown(f, s.WindowX(m) + 3 * 53 + 32, s.WindowY(m) + 4 * 48 + 48)
        Assert.Equal(3, g.Data.UnitObj(1).X)
        f.Dispose()
    End Sub

    ''' <summary>
    ''' The budget report (Secretary, Empire Budget) lists a category whose asset-6 share targets a
    ''' research the regime has made no progress on yet (no SE_Data 238 row): it shows 0% for it.
    ''' </summary>
    <Fact>
    Public Sub BudgetShowsAResearchTargetWithoutProgressAtZero()
        Dim g As GameClass = SEScenario.MakeWar(4, 4)
        Dim regId As String = g.Data.RegimeObj(0).id.ToString
        ' Category 5 of budget type 7 (listed) for the regime, 40% and 100 BP.
        SEScenario.List(g, 184).AddRowWithData("5", "7", regId, "40", "", "100")
        SEScenario.List(g, 188).AddRowWithData("7", "Science", "1")
        ' Its asset-6 share row targets research 3.
        SEScenario.List(g, 185).AddRowWithData("5", "6", "100", "100", "3")
        SEScenario.List(g, 236).AddRowWithData("3", "Optics")
        g.EventRelatedObj.ExecHardcodedStory_Secretary_RegimeBudget(0, 0, 0)
        Assert.Contains("[text]Optics at 0%[/text]", SEScenario.List(g, 158, "SE_IO").GetData(0, "FINALTEXT", 1))
    End Sub

    ''' <summary>
    ''' The tax report (Secretary, Tax Overview) of a regime that owns a unit without a historical
    ''' unit is drawn in full, soldier salaries included.
    ''' </summary>
    <Fact>
    Public Sub TaxReportWithAUnitWithoutHistoricalUnit()
        Dim g As GameClass = SEScenario.MakeWar(4, 4)
        Dim unr As Integer = g.Data.AddUnit(1, 1, 0)
        g.Data.UnitObj(unr).Regime = 0
        g.EventRelatedObj.ExecHardcodedStory_Secretary_TaxOverview(0, 0, 0)
        Assert.Contains("[text]SOLDIERS AND LEADER SALARIES[/text]", SEScenario.List(g, 158, "SE_IO").GetData(0, "FINALTEXT", 1))
    End Sub

    ''' <summary>
    ''' Check 216 (water level of an area slot): water that exactly fills the lowest hexes up to the
    ''' next height gives that height, on a 3 by 3 map with four hexes at 0 and five at 10.
    ''' </summary>
    <Fact>
    Public Sub WaterThatFillsTheLowestHexesExactlyReachesTheNextHeight()
        Dim g As GameClass = TestGame.MakeGame()
        Dim x, y As Integer
        g.Data = New DataClass(2, 2, True)
        For x = 0 To 2
            For y = 0 To 2
                g.Data.MapObj(0).HexObj(x, y).AreaCode(0) = If(x < 2 And y < 2, 0, 10)
            Next
        Next
        ' Level 1 pours 1 * 2 * 2 = 4, one per low hex; heights are counted in steps of 10.
        Assert.Equal(1, g.EventRelatedObj.CheckAreaslotWaterLevel(0, 1, 0, 0))
    End Sub

    ''' <summary>
    ''' Public spending (ActualPublicSpending, as Helper_DivideCreditsOverPopPrivate calls it) of
    ''' 100 credits over two zones with one worker point each: with no luxury part, both zones'
    ''' treasury shares of 50 reach the regime's credits.
    ''' </summary>
    <Fact>
    Public Sub PublicSpendingAddsTheTreasuryShareOfEveryZone()
        Dim g As GameClass = SEScenario.MakeWar(4, 4)
        Dim regId As String = g.Data.RegimeObj(0).id.ToString
        Dim zone As String
        For Each zone In New String() {"1", "2"}
            SEScenario.List(g, 123).AddRowWithData(zone, "", "", "", "", "", "", "", regId)
            SEScenario.List(g, 160).AddRowWithData(zone, "worker", "1")
        Next
        ' A culture level of 100 and a commerce of -100 leave no luxury part.
        SEScenario.List(g, 210).AddRowWithData(regId, "credits", "1000")
        SEScenario.List(g, 210).AddRowWithData(regId, "cultureLevel", "100")
        SEScenario.List(g, 210).AddRowWithData(regId, "commerce", "-100")
        g.EventRelatedObj.ActualPublicSpending(CInt(regId), 100)
        Assert.Equal("1100", SEScenario.List(g, 210).GetData2(0, regId, 1, "credits", 2))
    End Sub

    ''' <summary>
    ''' Unit to table (hardcoded DC 7) on side 0's turn in round 1, with no unit yet tagged: the row
    ''' naming historical unit 1 takes its unit off the map and deals the row's card to side 0.
    ''' </summary>
    <Fact>
    Public Sub UnitToTableDealsTheCardOfTheFirstRemovedUnits()
        Dim g As GameClass = SEScenario.MakeWar(4, 4)
        Dim unr As Integer
        SEScenario.AddTroops(g, 0, 1, 1, 0, 5)
        unr = SEScenario.AddTroops(g, 0, 1, 2, 0, 5)
        ' The template card that ExecHardcodedDC copies: card 2 of "VR Basic Lib".
        g.Data.AddLibrary()
        g.Data.LibraryObj(g.Data.LibraryCounter).name = "VR Basic Lib"
        g.Data.AddActionCard()
        g.Data.ActionCardObj(g.Data.ActionCardCounter).LibId.libSlot = g.Data.LibraryCounter
        g.Data.ActionCardObj(g.Data.ActionCardCounter).LibId.id = 2
        SEScenario.List(g, 76).AddRowWithData("", "", g.Data.UnitObj(unr).Historical.ToString, "0", "0", "1", "10", "Reserves", "They come.")
        g.EventRelatedObj.ExecHardcodedDC("7", "SE_Data", "", "")
        Assert.Equal(-1, g.Data.UnitObj(unr).X)
        Assert.Equal(0, g.Data.RegimeObj(0).ActionCardCounter)
        Assert.Equal("Reserves", g.Data.ActionCardObj(g.Data.RegimeObj(0).ActionCard(0)).Title)
    End Sub

    ''' <summary>
    ''' A leader's profile set to -1 or -3 (as the loyalty and computer rules change it) reads back
    ''' as set.
    ''' </summary>
    <Fact>
    Public Sub ANegativeProfileReadsBackAsSet()
        Dim g As GameClass = PoliticsTests.Scenario()
        PoliticsTests.SL(g, "SE_Data", 197).AddRowWithData("5", "democracy", "4")
        g.EventRelatedObj.republicaObj.Helper_SetCharProfilePlusMinus3(5, "democracy", -1)
        Assert.Equal(-1, g.EventRelatedObj.republicaObj.Helper_CharProfilePlusMinus3(5, "democracy"))
        g.EventRelatedObj.republicaObj.Helper_SetCharProfilePlusMinus3(5, "democracy", -3)
        Assert.Equal(-3, g.EventRelatedObj.republicaObj.Helper_CharProfilePlusMinus3(5, "democracy"))
    End Sub

    ''' <summary>
    ''' After round 10 a leader's average worth (SE_Data 196, column 43) takes this turn's proceeds
    ''' (column 41) at a weight of 1 in 11: 55 on an average of 44 gives 45.
    ''' </summary>
    <Fact>
    Public Sub LeaderWorthAverageAfterRoundTenKeepsItsWeight()
        Dim g As GameClass = PoliticsTests.Scenario()
        Dim leaders As StringListClass = PoliticsTests.SL(g, "SE_Data", 196)
        g.Data.Round = 11
        leaders.AddRowWithData("5", "", "", "", "", g.Data.RegimeObj(0).id.ToString, "1")
        leaders.Data(0, 41) = "55"
        leaders.Data(0, 43) = "44"
        g.EventRelatedObj.republicaObj.DowealthStats_WealthGainCalc()
        Assert.Equal("45", leaders.Data(0, 43))
    End Sub

    ''' <summary>
    ''' The share of a faction's seats that backs it (the unplug and install rules) is 0 when no
    ''' region sits with the faction.
    ''' </summary>
    <Fact>
    Public Sub SyndicSupportOfAFactionWithoutRegionsIsZero()
        Dim g As GameClass = PoliticsTests.Scenario()
        Assert.Equal(0, g.EventRelatedObj.republicaObj.Helper_FactionsSyndicSupportPerc(1))
    End Sub

End Class
