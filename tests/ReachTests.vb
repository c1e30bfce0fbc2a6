''' <summary>
''' Windows reached from the program's own screens: the credits from the start menu, the figurine
''' editor from the troop type editor, the blueprint designer and the political overview from the
''' management screen. Form1 takes the clicks and opens and closes the pop-up screen (14) as it
''' does in play.
''' </summary>
Public Class ReachTests
    Implements IDisposable

    Private g As GameClass = TestGame.MakeGame()
    Private f As Form1 = g.FormRef

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Clicks through Form1 the centre of mouse region d of screen s.
    ''' </summary>
    Private Sub ClickRegion(ByVal s As ScreenClass, ByVal d As Integer)
        Dim i As Integer
        For i = 0 To s.MouseCounter
            If s.MouseData(i) = d Then StartTests.MouseDown(f, s.MouseRect(i).X + CInt(s.MouseRect(i).Width / 2), s.MouseRect(i).Y + CInt(s.MouseRect(i).Height / 2))
        Next
    End Sub

    ''' <summary>
    ''' Clicks through Form1 the centre of the n-th sub-part that pick takes of window nr of the
    ''' screen shown.
    ''' </summary>
    Private Sub ClickPart(ByVal nr As Integer, ByVal pick As Func(Of SubPartClass, Boolean), Optional ByVal n As Integer = 0)
        Dim w As WindowClass = f.Screeny.WindowList(nr)
        Dim i As Integer
        For i = 0 To w.SubPartCounter
            If pick(w.SubPartList(i)) Then
                If n = 0 Then
                    StartTests.MouseDown(f, f.Screeny.WindowX(nr) + w.SubPartX(i) + CInt(w.SubPartW(i) / 2), f.Screeny.WindowY(nr) + w.SubPartY(i) + CInt(w.SubPartH(i) / 2))
                    Exit Sub
                End If
                n -= 1
            End If
        Next
        Throw New Exception("no such part")
    End Sub

    Private Sub ClickButton(ByVal nr As Integer, ByVal tip As String)
        ClickPart(nr, Function(p) TypeOf p Is TextButtonPartClass AndAlso p.Descript = tip)
    End Sub

    ''' <summary>
    ''' Clicks through Form1 the point x, y of window nr of the screen shown.
    ''' </summary>
    Private Sub ClickAt(ByVal nr As Integer, ByVal x As Integer, ByVal y As Integer)
        StartTests.MouseDown(f, f.Screeny.WindowX(nr) + x, f.Screeny.WindowY(nr) + y)
    End Sub

    ''' <summary>
    ''' A game of two regimes (0 in turn) whose data carry library libName's list id with 30 columns.
    ''' </summary>
    Private Function SeList(ByVal id As Integer, Optional ByVal libName As String = "SE_Data") As StringListClass
        Dim i As Integer
        Dim l As Integer = -1
        If g.Data.RegimeCounter = -1 Then
            g.Data.AddRegime()
            g.Data.AddRegime()
            g.Data.Turn = 0
            g.Data.Round = 1
        End If
        For i = 0 To g.Data.LibraryCounter
            If g.Data.LibraryObj(i).name = libName Then l = i
        Next
        If l = -1 Then
            g.Data.AddLibrary()
            l = g.Data.LibraryCounter
            g.Data.LibraryObj(l).name = libName
        End If
        g.Data.AddStringList()
        With g.Data.StringListObj(g.Data.StringListCounter)
            .LibId.libSlot = l
            .LibId.id = id
            For i = 0 To 29
                .AddCol(i - 1, "c" & i.ToString)
            Next
        End With
        Return g.Data.StringListObj(g.Data.StringListCounter)
    End Function

    <Fact>
    Public Sub CreditsOpenFromTheStartMenuAndTheirOkLeadsBackToIt()
        Dim menu As FirstScreenClass2
        StartTests.StartedForm(f)
        g.EditObj.ShowInitialMenu = True
        menu = New FirstScreenClass2(g, f, True)
        f.Screeny = menu
        ClickRegion(menu, 1003)
        Assert.IsType(Of ATCreditsInfoWindowClass)(f.Screeny.WindowList(0))
        ClickButton(0, "Click to return to main screen. [ESC]")
        Assert.Same(menu, f.Screeny)
    End Sub

    ''' <summary>
    ''' The figurine cache is built for product 6 data only, from the list RuleVar(728) names: code
    ''' 101 is art code 1's pose 15 in summer clothing, the sample Add Figurine takes.
    ''' </summary>
    <Fact>
    Public Sub FigurinesOfTheChosenTroopTypeAreComposedFromTheTroopTypeEditor()
        Dim types As SimpleTroopTypeScreenClass
        Dim gfx As StringListClass
        Dim c As Integer
        StartTests.StartedForm(f)
        g.Data = New DataClass(4, 4)
        g.Data.Product = 6
        g.Data.AddSFType()
        g.Data.AddSFType()
        g.Data.AddEventPic("figures.png")
        ' List 0 can't be named: the rule reads a value below 1 as none.
        g.Data.AddStringList()
        g.Data.AddStringList()
        gfx = g.Data.StringListObj(g.Data.StringListCounter)
        For c = 0 To 10
            gfx.AddCol(c, "c" & c.ToString)
        Next
        gfx.AddRowWithData("101", "1", "0", "0", "60", "120", "1", "15", "1", "", "rifleman.png")
        g.Data.RuleVar(728) = g.Data.StringListCounter
        types = New SimpleTroopTypeScreenClass(g, f)
        f.Screeny = types
        ' The second type in the list (rows of 16 from 20,80), then Figurines.
        ClickAt(0, 30, 104)
        ClickButton(0, "Compose the chosen type's figurines.")
        Assert.IsType(Of SimpleDynamicGfxWindow)(f.Screeny.WindowList(0))
        ' Add Figurine (350,370), then Exit (10,10).
        ClickAt(0, 430, 387)
        ClickAt(0, 50, 27)
        Assert.Same(types, f.Screeny)
        Assert.Equal(-1, g.Data.SFTypeObj(0).FigurinesList.Counter)
        Assert.Equal(0, g.Data.SFTypeObj(1).FigurinesList.Counter)
        Assert.Equal(101, g.Data.SFTypeObj(1).FigurinesList.Id(0))
        ' Product 7 data keep no figurine cache: Figurines does nothing there.
        g.Data.Product = 7
        types = New SimpleTroopTypeScreenClass(g, f)
        f.Screeny = types
        ClickAt(0, 30, 104)
        ClickButton(0, "Compose the chosen type's figurines.")
        Assert.Same(types, f.Screeny)
    End Sub

    ''' <summary>
    ''' Model type 3 has one slot of option group 1 (column 4) with two options (value in column 6);
    ''' the regime has blueprint 5 of it. A new blueprint takes the next id and number and the
    ''' slot's first option; deleting it selects the blueprint before it.
    ''' </summary>
    <Fact>
    Public Sub BlueprintsAreMadeChosenAndDeletedFromTheManagementScreen()
        Dim mng As ManagementScreenClass
        Dim bp As StringListClass
        Dim reg As String
        StartTests.StartedForm(f)
        g.Data = New DataClass(4, 4)
        SeList(225).AddRowWithData("3", "Tank", "", "", "1")
        SeList(232).AddRowWithData("1", "", "", "Light Gun", "", "", "4")
        g.Data.StringListObj(g.Data.StringListCounter).AddRowWithData("1", "", "", "Heavy Gun", "", "", "7")
        bp = SeList(567)
        SeList(169)
        SeList(168)
        reg = g.Data.RegimeObj(0).id.ToString
        bp.AddRowWithData("5", "3", reg, "Tank Design #1")
        mng = New ManagementScreenClass(g, f)
        f.Screeny = mng
        ClickRegion(mng, 53)
        ' The designer over the CLOSE pop-up; its model type list starts at 20,70 in rows of 16.
        Assert.IsType(Of SpecialWindowClass8)(f.Screeny.WindowList(1))
        ClickAt(1, 30, 78)
        ClickButton(1, "Make a new blueprint for the chosen model type.")
        Assert.Equal({"6", "3", reg, "Tank Design #2", "4"}, {bp.Data(1, 0), bp.Data(1, 1), bp.Data(1, 2), bp.Data(1, 3), bp.Data(1, 15)})
        ClickPart(1, Function(p) TypeOf p Is BradatroRadioPartClass, 1)
        Assert.Equal("7", bp.Data(1, 15))
        Assert.Equal("", bp.Data(0, 15))
        ClickButton(1, "Delete the chosen blueprint.")
        Assert.Equal(0, bp.Length)
        Assert.Equal(5, g.EditObj.se1_blueprintID)
        ' CLOSE (350,150 in the pop-up under the designer).
        ClickAt(0, 400, 168)
        Assert.Same(mng, f.Screeny)
    End Sub

    ''' <summary>
    ''' The map's attack choice, cancelled, leaves the map's own refresh in MyDelegate; BLUEPRINTS,
    ''' opened once the map has gone, still closes back to the management screen.
    ''' </summary>
    <Fact>
    Public Sub BlueprintsCloseBackToTheManagementScreenAfterAMapPopup()
        Dim file As String = AppDomain.CurrentDomain.BaseDirectory & "treach.se1"
        StartTests.StartedForm(f)
        g.Data = New DataClass(4, 4)
        SeList(225)
        SeList(567)
        g.Data.AddPeople()
        g.Data.AddSFType()
        g.Data.LandscapeTypeObj(0).MoveCost(0) = 20
        SEScenario.AddTroops(g, 0, 2, 2, 0, 5)
        SEScenario.AddTroops(g, 1, 3, 2, 0, 5)
        g.Data.RuleVar(701) = 1
        ' Saved at set-up and loaded as the game loop loads a game; moves as the order bar sets them.
        g.Data.Round = 0
        g.Data.serialize(file)
        g.Data.LoadGame = file
        g.HandyFunctionsObj.LoadGameNow()
        IO.File.Delete(file)
        g.EditObj.udsUnitOrderMode = 1
        g.EditObj.Zoom = 0
        f.Screeny = New PlayScreenClass2(g, f)
        ' The unit at hex 2,2 (138,120 on the map under the 75 pixel bar), then a right click on the
        ' enemy at 3,2 (191,144): the attack choice, cancelled.
        StartTests.MouseDown(f, 138, 195)
        StartTests.Raise(f, "OnMouseDown", New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, 191, 219, 0))
        Assert.IsType(Of CombatSelectWindowClass)(f.Screeny.WindowList(0))
        ClickButton(0, "Click to return to main screen [Esc]")
        ClickRegion(f.Screeny, 24)
        ClickRegion(f.Screeny, 53)
        ' CLOSE (350,150 in the pop-up under the designer).
        ClickAt(0, 400, 168)
        Assert.IsType(Of ManagementScreenClass)(f.Screeny)
    End Sub

    ''' <summary>
    ''' Regime 0 is at Syndic Democracy (system 3), level 2, and has feat 531: feats 53j of its
    ''' system up to its level are within reach, the others of it and those of other systems not.
    ''' </summary>
    <Fact>
    Public Sub PoliticalOverviewFromTheManagementScreenTellsWhichFeatsTheRegimeHasAndCanGet()
        Dim mng As ManagementScreenClass
        Dim names, present As StringListClass
        Dim w As WindowClass
        Dim titles As New List(Of String)
        Dim i As Integer
        Dim reg As String
        StartTests.StartedForm(f)
        g.Data = New DataClass(4, 4)
        ' START draws GameID below 100,000,000; the card pack's seed is GameID * 29 and wraps.
        g.Data.GameID = 99999999
        SeList(210).AddRowWithData("1", "currentSystem", "3")
        reg = g.Data.RegimeObj(0).id.ToString
        g.Data.StringListObj(g.Data.StringListCounter).Data(0, 0) = reg
        g.Data.StringListObj(g.Data.StringListCounter).AddRowWithData(reg, "currentSystemLevel", "2")
        SeList(388).AddRowWithData(reg, "531")
        names = SeList(387)
        present = SeList(81, "SE_Present")
        For Each feat In New Integer() {531, 532, 533, 541}
            names.AddRowWithData(feat.ToString, "", "", "Feat" & feat.ToString)
            present.AddRowWithData("{regimefeat}Feat" & feat.ToString, "", "t", "", "", "x")
        Next
        For Each l In New Integer() {258, 277, 402, 188}
            SeList(l)
        Next
        mng = New ManagementScreenClass(g, f)
        f.Screeny = mng
        ClickRegion(mng, 54)
        w = f.Screeny.WindowList(0)
        Assert.IsType(Of SpecialWindowClass9)(w)
        For i = 0 To w.MouseCounter
            titles.Add(w.MouseTitle(i))
        Next
        Assert.Contains("WE HAVE Regime Feat: Feat531", titles)
        Assert.Contains("WE COULD GET Regime Feat: Feat532", titles)
        Assert.Contains("IMPOSSIBLE TO GET Regime Feat: Feat533", titles)
        Assert.Contains("IMPOSSIBLE TO GET Regime Feat: Feat541", titles)
        ClickButton(0, "Click to close. [ESC]")
        Assert.Same(mng, f.Screeny)
    End Sub

    ''' <summary>
    ''' Clicks through Form1 the centre of hex x, y of the play screen's map at zoom 0 (64x48 tiles
    ''' 53 apart, odd columns 24 lower), with the right button when right.
    ''' </summary>
    Private Sub ClickHex(ByVal x As Integer, ByVal y As Integer, Optional ByVal right As Boolean = False)
        StartTests.Raise(f, "OnMouseDown", New System.Windows.Forms.MouseEventArgs(If(right, System.Windows.Forms.MouseButtons.Right, System.Windows.Forms.MouseButtons.Left), 1, f.Screeny.WindowX(0) + 53 * x + 32, f.Screeny.WindowY(0) + 48 * y + 24 + 24 * (x Mod 2), 0))
    End Sub

    ''' <summary>
    ''' A 6x5 war of SEScenario (regime 0 west of column 3) whose map takes orders by the order
    ''' mode (RuleVar 701 = orderMode, 0 for none), with regime 0's unit on hex x, 2 and regime 1's on hex 3, 2 (seen); saved
    ''' and loaded as the game loop loads a game, on the play screen with the own unit selected.
    ''' Returns the own unit.
    ''' </summary>
    Private Function PlayWar(ByVal x As Integer, Optional ByVal orderMode As Integer = 1) As Integer
        Dim u As Integer
        f.Dispose()
        g = SEScenario.MakeWar(6, 5)
        f = g.FormRef
        g.Data.RuleVar(701) = orderMode
        g.Data.LandscapeTypeObj(0).MoveCost(g.Data.SFTypeObj(0).MoveType) = 20
        g.Data.MapObj(0).HexObj(3, 2).MaxRecon = 1
        ' Regime 0 is at war with regime 1 (dipClear), so may fire at it.
        SEScenario.List(g, 275).AddRowWithData(g.Data.RegimeObj(0).id.ToString, g.Data.RegimeObj(1).id.ToString, "dipClear", "1")
        u = SEScenario.AddTroops(g, 0, x, 2, 0, 10)
        SEScenario.AddTroops(g, 1, 3, 2, 0, 1)
        g.Data.serialize(AppDomain.CurrentDomain.BaseDirectory & "treach.se1")
        g.Data.LoadGame = AppDomain.CurrentDomain.BaseDirectory & "treach.se1"
        g.HandyFunctionsObj.LoadGameNow()
        File.Delete(AppDomain.CurrentDomain.BaseDirectory & "treach.se1")
        g.EditObj.Zoom = 0
        StartTests.StartedForm(f)
        f.Screeny = New PlayScreenClass2(g, f)
        ClickHex(x, 2)
        Return u
    End Function

    ''' <summary>
    ''' The battle countdown the attack window armed runs out at Form1's next tick: the map's timer
    ''' starts the battle in its pop-up (7).
    ''' </summary>
    Private Sub CountdownRunsOut()
        g.EditObj.BattleTimer = DateTime.Now.AddSeconds(-1)
        GetType(Form1).GetMethod("Timer1_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, New Object() {Nothing, EventArgs.Empty})
        Assert.IsType(Of CombatResultWindowClass2)(f.Screeny.WindowList(0))
    End Sub

    ''' <summary>
    ''' The reach shows at once, lit on the map (hex 2, 3 is in it); SELECT clears it.
    ''' </summary>
    <Fact>
    Public Sub MoveButtonLetsTheSelectedUnitMoveToAHexInReach()
        Dim u, px, py As Integer
        Dim w As WindowClass
        u = PlayWar(1)
        w = f.Screeny.WindowList(0)
        ClickRegion(f.Screeny, 101)
        Assert.NotEqual(0, CInt(w.SubPartList(0).OwnBitmap.GetPixel(138, 168).R))
        ClickRegion(f.Screeny, 100)
        Assert.Equal(0, CInt(w.SubPartList(0).OwnBitmap.GetPixel(138, 168).R))
        ClickRegion(f.Screeny, 101)
        ClickHex(2, 3, True)
        Assert.Equal({2, 3}, {g.Data.UnitObj(u).X, g.Data.UnitObj(u).Y})
        Assert.Equal(80, g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Ap)
        ' The screen shows the map as the move left it, the old and the new hex (1,2 and 2,3).
        f.Screeny.Paint()
        For px = 53 To 170 Step 2
            For py = 120 To 192 Step 2
                Assert.Equal(w.SubPartList(0).OwnBitmap.GetPixel(px, py), w.OwnBitmap.GetPixel(px, py))
            Next
        Next
    End Sub

    <Fact>
    Public Sub MoveButtonLetsTheSelectedUnitAttackAnAdjacentEnemy()
        PlayWar(2)
        ClickRegion(f.Screeny, 101)
        ClickHex(3, 2, True)
        ClickButton(0, "Click to start the attack [Space]")
        CountdownRunsOut()
        Assert.Equal({3, 2, 1}, {g.TempCombat.TargetX, g.TempCombat.TargetY, g.TempCombat.CombatType})
    End Sub

    <Fact>
    Public Sub ArtilleryButtonLetsTheSelectedUnitFireAtAnEnemyHexInRange()
        PlayWar(1)
        g.Data.SFTypeObj(0).ArtRange = 2
        ClickRegion(f.Screeny, 111)
        ClickHex(3, 2, True)
        ClickButton(0, "Click to start the ranged attack [Space]")
        CountdownRunsOut()
        Assert.Equal({3, 2, 3}, {g.TempCombat.TargetX, g.TempCombat.TargetY, g.TempCombat.CombatType})
    End Sub

    ''' <summary>
    ''' Air units of AirAPRule 50 reach 2 hexes: the enemy hex 3, 2 is in range, 4, 2 is not.
    ''' </summary>
    <Fact>
    Public Sub AirStrikeButtonShowsTheRangeOfTheSelectedUnitsAirUnits()
        PlayWar(1)
        g.Data.SFTypeObj(0).Theater = 2
        g.Data.SFTypeObj(0).AirAPRule = 50
        g.Data.MapObj(0).HexObj(4, 2).MaxRecon = 1
        ClickRegion(f.Screeny, 114)
        Assert.Equal(14, g.EditObj.OrderType)
        Assert.Equal(2, g.EditObj.TempValue(0).Value(3, 2))
        Assert.Equal(9999, g.EditObj.TempValue(0).Value(4, 2))
    End Sub

    ''' <summary>
    ''' Where the map reads no order mode (RuleVar 701 = 0, as a new scenario has), MOVE gives the
    ''' selected unit the move order, which a left click carries out; the enemy's hex is out of
    ''' its reach and leaves the order standing.
    ''' </summary>
    <Fact>
    Public Sub MoveButtonGivesTheMoveOrderWhereTheMapReadsNoOrderMode()
        Dim u As Integer
        u = PlayWar(1, 0)
        ClickRegion(f.Screeny, 101)
        ClickHex(3, 2)
        Assert.Equal({1, 2, 1}, {g.Data.UnitObj(u).X, g.Data.UnitObj(u).Y, g.EditObj.OrderType})
        ClickHex(2, 3)
        Assert.Equal({2, 3}, {g.Data.UnitObj(u).X, g.Data.UnitObj(u).Y})
        Assert.Equal(80, g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Ap)
    End Sub

    ''' <summary>
    ''' A right click on the selected unit's hex leaves the map's callback for a pop-up (118) the
    ''' play screen doesn't open. Pop-ups opened once that map has gone, from the management
    ''' screen or from the map of a new play screen, close back to their screen.
    ''' </summary>
    <Fact>
    Public Sub PopupsOpenedAfterAMapsRightClickCloseBackToTheirScreen()
        PlayWar(2)
        ClickHex(2, 2, True)
        ClickRegion(f.Screeny, 24)
        ClickRegion(f.Screeny, 53)
        ' CLOSE (350,150 in the pop-up under the designer).
        ClickAt(0, 400, 168)
        Assert.IsType(Of ManagementScreenClass)(f.Screeny)
        StartTests.Raise(f, "OnKeyDown", New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Escape))
        ClickHex(2, 2)
        ClickHex(2, 2, True)
        ClickRegion(f.Screeny, 24)
        StartTests.Raise(f, "OnKeyDown", New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Escape))
        ClickHex(2, 2)
        ClickRegion(f.Screeny, 101)
        ClickHex(3, 2, True)
        ClickButton(0, "Click to return to main screen [Esc]")
        Assert.IsType(Of MapWindowClass2)(f.Screeny.WindowList(0))
    End Sub

    ''' <summary>
    ''' Regime 0's hexes lie in zones 3, 2 and 1 by column (0 to 2), zone 1 without a capital.
    ''' ZONES, a right click on hex 1, 3 picks zone 2, and a left click on hex 2, 3 (touching zone
    ''' 2 and regime 1's column 3) moves that hex into it.
    ''' </summary>
    <Fact>
    Public Sub ZonesOrderMovesABorderHexIntoThePickedZone()
        Dim zones, x, y As Integer
        PlayWar(1)
        g.Data.AddLibVar(0)
        zones = g.Data.LibVarCounter
        g.Data.LibVarObj(zones).name = "Zones"
        For x = 0 To 2
            For y = 0 To 5
                g.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(zones, 3 - x)
            Next
            SEScenario.List(g, 123).AddRowWithData((x + 1).ToString, "", "", "", "", "", "", "", g.Data.RegimeObj(0).id.ToString)
        Next
        ClickRegion(f.Screeny, 154)
        ClickHex(1, 3, True)
        ClickHex(2, 3)
        Assert.Equal(2, g.Data.MapObj(0).HexObj(2, 3).GetHexLibVarValue(zones))
    End Sub
End Class
