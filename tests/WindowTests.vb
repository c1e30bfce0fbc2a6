Public Class WindowTests
    Implements IDisposable

    Private g As GameClass = TestGame.MakeGame()

    ' Each test's form (and its bitmaps) is freed when the test ends.
    Public Sub Dispose() Implements IDisposable.Dispose
        g.FormRef.Dispose()
    End Sub

    <Fact>
    Public Sub RegisterPopupStoresTypedUserAndAsksTheServerToRegister()
        Dim w As RegisterPopup
        Dim wr As WindowReturnClass
        g.EditObj.PbemUserName = ""
        g.EditObj.PbemEmail = ""
        w = New RegisterPopup(g)
        ' The username box (80,100) takes the keys Form1 collected at the next tick.
        Assert.True(w.HandleMouseClick(90, 110, 1).Flag)
        g.EditObj.TextInputString = "kim"
        w.handleTimer()
        g.EditObj.TextInputString = "zz"
        w.HandleMouseClick(90, 350, 1)
        w.handleTimer()
        wr = w.HandleMouseClick(330, 420, 1)
        Assert.Equal("kim", g.EditObj.PbemUserName)
        Assert.Equal("zz", g.EditObj.PbemEmail)
        Assert.Equal(ServerCommandType.Register, g.EditObj.ServerCommand)
        Assert.Equal(15, g.EditObj.PopupValue)
        Assert.Equal(5, wr.CommandType(0))
        Assert.Equal(14, wr.CommandData(0))
        Assert.Contains("PbemUserName=kim", File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "editobj.txt"))
        ' The next game would start with these settings.
        File.Delete(AppDomain.CurrentDomain.BaseDirectory & "editobj.txt")
    End Sub

    <Fact>
    Public Sub PopupWithoutItsOwnWindowAsksAQuestionAndItsAnswerClosesThePopup()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        g.EditObj.PopupValue = 2
        g.EditObj.QuestionText = ""
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        Assert.Equal("MESSAGE", g.EditObj.QuestionText)
        g.EditObj.AnswerChosen = 0
        ' The one answer button sits at 350,150 in the 800x200 window centred on the screen.
        sr = s.HandleMouseClick(s.WindowX(0) + 360, s.WindowY(0) + 160, 1)
        Assert.Equal(1, g.EditObj.AnswerChosen)
        Assert.True(sr.ClosePopUp)
        sr = s.HandleKeyPress(27)
        Assert.Equal(2, g.EditObj.AnswerChosen)
    End Sub

    <Fact>
    Public Sub QuestionPopupReturnsTheAnswerClicked()
        Dim w As FlexMessageWindowClass
        Dim wr As WindowReturnClass
        g.EditObj.QuestionText = "Which way? North or south."
        g.EditObj.AnswerCount = 3
        g.EditObj.AnswerText(1) = "NORTH"
        g.EditObj.AnswerText(2) = "SOUTH"
        g.EditObj.AnswerText(3) = "STAY"
        w = New FlexMessageWindowClass(g)
        wr = w.HandleMouseClick(300, 110, 1)
        Assert.Equal(2, g.EditObj.AnswerChosen)
        Assert.Equal(6, wr.CommandType(0))
        wr = w.HandleMouseClick(420, 110, 1)
        Assert.Equal(3, g.EditObj.AnswerChosen)
        Assert.False(w.HandleMouseClick(300, 20, 1).Flag)
    End Sub

    ''' <summary>
    ''' A 5x5 map with two regimes, one people, one troop type and one historical unit (0) per
    ''' added unit; returns the unit of regime 0 at 2,2.
    ''' </summary>
    Private Function TwoRegimes() As Integer
        Dim u As Integer
        Dim sf As Integer
        g.Data = New DataClass(4, 4)
        g.Data.AddRegime()
        g.Data.AddRegime()
        g.Data.RegimeObj(0).Name = "North"
        g.Data.RegimeObj(1).Name = "South"
        g.Data.AddPeople()
        g.Data.AddSFType()
        g.Data.SFTypeObj(0).PowerPts = 2
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(0).People = 0
        u = g.Data.AddUnit(2, 2, 0)
        g.Data.UnitObj(u).Regime = 0
        g.Data.UnitObj(u).Historical = 0
        g.Data.UnitObj(u).Name = "1st Army"
        sf = g.Data.AddSF(u)
        g.Data.SFObj(sf).Type = 0
        g.Data.SFObj(sf).Qty = 5
        g.Data.SFObj(sf).People = 0
        g.Data.SFObj(sf).Ap = 100
        g.Data.SFObj(sf).Rdn = 100
        g.Data.LandscapeTypeObj(0).MoveCost(g.Data.SFTypeObj(0).MoveType) = 20
        g.Data.Round = 1
        g.Data.Turn = 0
        g.EditObj.MapSelected = 0
        Return u
    End Function

    <Fact>
    Public Sub ChatKeepsAPostAndItsWriterMayDeleteItThisRound()
        Dim w As ChatWindowClass
        TwoRegimes()
        g.Data.PbemGameID = 7
        w = New ChatWindowClass(g)
        ' The text box is at 760,285 (370x100), POST MESSAGE at 760,424 and DELETE LAST at 970,424.
        w.HandleMouseClick(800, 300, 1)
        g.EditObj.TextInputString = "  hold the river  "
        w.handleTimer()
        w.HandleMouseClick(800, 440, 1)
        Assert.Equal(0, g.Data.chatMesCounter)
        Assert.Equal("hold the river", g.Data.chatMesText(0))
        Assert.Equal(g.Data.RegimeObj(0).id, g.Data.chatMesFrom(0))
        Assert.Equal(g.Data.RegimeObj(1).id, g.Data.chatMesTo(0))
        Assert.Equal(1, g.Data.chatMesRound(0))
        ' An empty box posts nothing.
        w.HandleMouseClick(800, 440, 1)
        Assert.Equal(0, g.Data.chatMesCounter)
        w.HandleMouseClick(1000, 440, 1)
        Assert.Equal(-1, g.Data.chatMesCounter)
    End Sub

    <Fact>
    Public Sub ChatRefusesTheSixthPostOfARound()
        Dim w As ChatWindowClass
        Dim i As Integer
        TwoRegimes()
        g.Data.PbemGameID = 7
        w = New ChatWindowClass(g)
        For i = 1 To 6
            w.HandleMouseClick(800, 300, 1)
            g.EditObj.TextInputString = "post " & i.ToString
            w.handleTimer()
            w.HandleMouseClick(800, 440, 1)
        Next
        Assert.Equal(4, g.Data.chatMesCounter)
        Assert.Equal("post 5", g.Data.chatMesText(4))
    End Sub

    <Fact>
    Public Sub MapClickSelectsTheUnitAndAMoveOrderMovesIt()
        Dim w As MapWindowClass2
        Dim u As Integer
        u = TwoRegimes()
        g.Data.RuleVar(701) = 1
        g.EditObj.udsUnitOrderMode = 1
        g.Data.LandscapeTypeObj(0).MoveCost(g.Data.SFTypeObj(0).MoveType) = 60
        ' Saved at set-up and loaded as the game loop loads a game, then played in round 1.
        g.Data.Round = 0
        g.Data.serialize(AppDomain.CurrentDomain.BaseDirectory & "tgfx_map.se1")
        g.Data.LoadGame = AppDomain.CurrentDomain.BaseDirectory & "tgfx_map.se1"
        g.HandyFunctionsObj.LoadGameNow()
        File.Delete(AppDomain.CurrentDomain.BaseDirectory & "tgfx_map.se1")
        g.Data.Round = 1
        g.EditObj.Zoom = 0
        w = New MapWindowClass2(g, 112, 0, -2)
        ' Hex 2,2 is the 64x48 tile at 106,96 at zoom 0: a left click selects it and its unit
        ' and, in move mode, lays out the move.
        w.HandleMouseClick(138, 120, 1)
        Assert.Equal(2, g.SelectX)
        Assert.Equal(2, g.SelectY)
        Assert.Equal(u, g.EditObj.UnitSelected)
        Assert.Equal(1, g.EditObj.OrderType)
        ' 100 AP at 60 a hex: hex 4,4 (at 212,192) is out of reach, hex 3,2 (odd column, at
        ' 159,120) is not; a right click moves there.
        w.HandleMouseClick(244, 216, 2)
        Assert.Equal(2, g.Data.UnitObj(u).X)
        w.HandleMouseClick(191, 144, 2)
        Assert.Equal(3, g.Data.UnitObj(u).X)
        Assert.Equal(2, g.Data.UnitObj(u).Y)
        Assert.Equal(40, g.Data.SFObj(0).Ap)
    End Sub

    ''' <summary>
    ''' Centres of the parts of window w for which pick is true, in the order they were added.
    ''' </summary>
    Private Function PartCentres(ByVal w As WindowClass, ByVal pick As Func(Of Object, Boolean)) As List(Of Point)
        Dim i As Integer
        Dim l As New List(Of Point)
        For i = 0 To w.SubPartCounter
            If pick(w.SubPartList(i)) Then l.Add(New Point(w.SubPartX(i) + CInt(w.SubPartW(i) / 2), w.SubPartY(i) + CInt(w.SubPartH(i) / 2)))
        Next
        Return l
    End Function

    Private Function PartCentre(ByVal w As WindowClass, ByVal pick As Func(Of Object, Boolean)) As Point
        Return PartCentres(w, pick)(0)
    End Function

    ''' <summary>
    ''' Centre of the button of window w with tooltip tip.
    ''' </summary>
    Private Function Button(ByVal w As WindowClass, ByVal tip As String) As Point
        Return PartCentre(w, Function(o) TypeOf o Is TextButtonPartClass AndAlso CType(o, TextButtonPartClass).Descript = tip)
    End Function

    ''' <summary>
    ''' Centre of the first mouse region of window w with MouseData d and MouseData2 d2.
    ''' </summary>
    Private Function MouseCentre(ByVal w As WindowClass, ByVal d As Integer, ByVal d2 As Integer) As Point
        Dim i As Integer
        For i = 0 To w.MouseCounter
            If w.MouseData(i) = d And w.MouseData2(i) = d2 Then Return New Point(w.MouseRect(i).X + CInt(w.MouseRect(i).Width / 2), w.MouseRect(i).Y + CInt(w.MouseRect(i).Height / 2))
        Next
        Throw New Exception("no such region")
    End Function

    <Fact>
    Public Sub BattlegroupWindowMovesASubformationToTheOtherUnit()
        Dim w As BattlegroupWindowClass
        Dim a, b As Integer
        Dim p As Point
        a = TwoRegimes()
        g.Data.SFTypeObj(0).Ratio = 1
        g.Data.Product = 6
        b = g.Data.AddUnit(2, 2, 0)
        g.Data.UnitObj(b).Regime = 0
        ' A battlegroup takes troops of any type.
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(1).BattleGroup = 1
        g.Data.UnitObj(b).Historical = 1
        g.Data.UnitObj(b).HistoricalSubPart = 0
        g.Data.UnitObj(b).Name = "2nd Army"
        g.EditObj.UnitSelected = a
        g.SelectX = 2
        g.SelectY = 2
        w = New BattlegroupWindowClass(g)
        p = MouseCentre(w, 2, b)
        w.HandleMouseClick(p.X, p.Y, 1)
        ' All 5 troops on the slider (its right end adds ten steps), then Transfer.
        p = PartCentre(w, Function(o) TypeOf o Is NumberSliderSubPartClass2)
        w.HandleMouseClick(p.X + 90, p.Y + 10, 1)
        p = Button(w, "Go ahead and make the selected transfer.")
        w.HandleMouseClick(p.X, p.Y, 1)
        ' The emptied unit is gone; the other holds the 5 troops.
        Assert.Equal(0, g.Data.UnitCounter)
        Assert.Equal("2nd Army", g.Data.UnitObj(0).Name)
        Assert.Equal(0, g.Data.UnitObj(0).SFCount)
        Assert.Equal(5, g.Data.SFObj(g.Data.UnitObj(0).SFList(0)).Qty)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(2, 2).UnitCounter)
    End Sub

    ''' <summary>
    ''' Adds string list id of library lib (made when missing; SE_Data by default), cols columns
    ''' wide, as an SE scenario holds its tables; returns its slot.
    ''' </summary>
    Private Function SeList(ByVal id As Integer, ByVal cols As Integer, Optional ByVal libName As String = "SE_Data") As Integer
        Dim i, l As Integer
        l = -1
        For i = 0 To g.Data.LibraryCounter
            If g.Data.LibraryObj(i).name = libName Then l = i
        Next
        If l = -1 Then
            g.Data.AddLibrary()
            l = g.Data.LibraryCounter
            g.Data.LibraryObj(l).name = libName
        End If
        g.Data.AddStringList()
        g.Data.StringListObj(g.Data.StringListCounter).LibId.libSlot = l
        g.Data.StringListObj(g.Data.StringListCounter).LibId.id = id
        For i = 0 To cols - 1
            g.Data.StringListObj(g.Data.StringListCounter).AddCol(i - 1, "c" & i.ToString)
        Next
        Return g.Data.StringListCounter
    End Function

    <Fact>
    Public Sub CardTargetMapPlaysTheCardOnAHighlightedHex()
        Dim w As MapSelectWindowClass
        Dim wr As WindowReturnClass
        TwoRegimes()
        g.Data.AddActionCard()
        g.Data.ActionCardObj(0).PPCost = 5
        g.Data.RegimeObj(0).AddActionCard(0)
        g.Data.RegimeObj(0).ResPts = 20
        g.Data.MapObj(0).HexObj(3, 1).AreaCode(0) = 7
        g.EditObj.AreaSlot = 0
        g.EditObj.AreaValue = 7
        g.EditObj.OrderType = 23
        g.EditObj.DoCardSlot = 0
        g.EditObj.HandCard = -1
        g.SelectX = 4
        g.SelectY = 4
        w = New MapSelectWindowClass(g)
        ' The highlighted hex nearest the top left is preselected.
        Assert.Equal(3, g.SelectX)
        Assert.Equal(1, g.SelectY)
        ' The map sits at 50,80: hex 0,0 is not highlighted, so SELECT (695,627) does nothing.
        w.HandleMouseClick(82, 104, 1)
        Assert.Equal(0, g.SelectX)
        w.HandleMouseClick(800, 650, 1)
        Assert.Equal(0, g.Data.RegimeObj(0).ActionCardCounter)
        ' Hex 3,1 (odd column, tile at 159,72) is; SELECT then plays the card in hand slot 0.
        w.HandleMouseClick(241, 176, 1)
        wr = w.HandleMouseClick(800, 650, 1)
        Assert.Equal(-1, g.Data.RegimeObj(0).ActionCardCounter)
        Assert.Equal(15, g.Data.RegimeObj(0).ResPts)
        Assert.Equal(-1, g.EditObj.AreaSlot)
        Assert.Equal(14, g.EditObj.PopupValue)
        Assert.Equal(5, wr.CommandType(0))
    End Sub

    <Fact>
    Public Sub CardTargetMapMinimapClickSelectsTheHexAndRepaints()
        Dim w As MapSelectWindowClass
        Dim wr As WindowReturnClass
        TwoRegimes()
        g.Data.AddActionCard()
        g.EditObj.HandCard = 0
        g.EditObj.AreaSlot = 0
        g.EditObj.AreaValue = 7
        w = New MapSelectWindowClass(g)
        ' The minimap sits at 720,50 (200x150); its centre lies on hex 2,2 of the 5x5 map.
        wr = w.HandleMouseClick(820, 125, 1)
        Assert.Equal(2, g.SelectX)
        Assert.True(wr.Flag)
    End Sub

    <Fact>
    Public Sub TurnLoopStopsAtTheHumanWhoLogsInAndStartsOnTheMap()
        Dim s As GameLoopScreenClass2
        Dim sr As ScreenReturnClass
        Dim x0, y0 As Integer
        TwoRegimes()
        g.Data.Round = 0
        g.Data.RuleVar(839) = 1
        ' The general set-up table every SE scenario has.
        SeList(156, 3)
        s = New GameLoopScreenClass2(g, g.FormRef, True)
        ' One tick starts round 1 and opens the first regime's turn, then the login shows.
        sr = s.HandleTimer()
        Assert.Equal(0, sr.NewScreen)
        Assert.Equal(1, g.Data.Round)
        Assert.Equal(0, g.Data.Turn)
        Assert.False(g.Data.InTurn)
        ' The 1024x768 window is centred; LOGIN at 400,710, then START TURN at 455,710.
        x0 = CInt((g.ScreenWidth - 1024) / 2)
        y0 = CInt((g.ScreenHeight - 768) / 2)
        s.HandleMouseClick(x0 + 420, y0 + 725, 1)
        sr = s.HandleMouseClick(x0 + 475, y0 + 725, 1)
        Assert.True(g.Data.InTurn)
        Assert.Equal(11, sr.NewScreen)
        Assert.Equal(2, g.SelectX)
        Assert.Equal(2, g.SelectY)
    End Sub

    <Fact>
    Public Sub IntroSetUpStartsTheGameInTheTurnLoop()
        Dim s As FirstScreenClass2
        Dim sr As ScreenReturnClass
        Dim x0, y0 As Integer
        TwoRegimes()
        g.Data.Round = 3
        g.Data.RuleVar(839) = 1
        g.Data.GameID = -1
        g.EditObj.ShowInitialMenu = False
        s = New FirstScreenClass2(g, g.FormRef, True)
        ' The set-up window (1024x768, centred) has START at 800,710.
        x0 = CInt((g.ScreenWidth - 1024) / 2)
        y0 = CInt((g.ScreenHeight - 768) / 2)
        sr = s.HandleMouseClick(x0 + 860, y0 + 735, 1)
        Assert.Equal(13, sr.NewScreen)
        Assert.Equal(0, g.Data.Round)
        Assert.True(g.Data.GameID > -1)
    End Sub

    <Fact>
    Public Sub ReportPopupTakesADecisionItCanPayFor()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim opt As String
        Dim x0, y0 As Integer
        TwoRegimes()
        opt = "[element][type]option[/type][optiontitle]Build[/optiontitle][optiontext]A wall.[/optiontext][optionpp]50[/optionpp][optionevent]-1[/optionevent][/element]"
        opt = opt & "[element][type]option[/type][optiontitle]Wait[/optiontitle][optiontext]And see.[/optiontext][optionpp]5[/optionpp][optionevent]-1[/optionevent][/element]"
        g.HandyFunctionsObj.AddMessageForOne("[element][type]text[/type][text]The river rises.[/text][/element]" & opt, 0, -1, 3, "", "Flood")
        g.Data.RegimeObj(0).ResPts = 20
        g.EditObj.FromMessage = 0
        g.EditObj.PopupValue = 0
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        x0 = s.WindowX(0)
        y0 = s.WindowY(0)
        ' The first option (50PP) is selected: DECIDE (640,605) cannot be clicked.
        sr = s.HandleMouseClick(x0 + 760, y0 + 635, 1)
        Assert.False(sr.ClosePopUp)
        Assert.Equal(20, g.Data.RegimeObj(0).ResPts)
        ' The second option (rows of 40 from 50,550), then DECIDE.
        s.HandleMouseClick(x0 + 100, y0 + 610, 1)
        sr = s.HandleMouseClick(x0 + 760, y0 + 635, 1)
        Assert.True(sr.ClosePopUp)
        Assert.Equal(15, g.Data.RegimeObj(0).ResPts)
        ' The choice is kept as its element of the message (0 is the text).
        Assert.Equal(2, g.Data.RegimeObj(0).MesChosen(0))
    End Sub

    <Fact>
    Public Sub ReportPopupDecidesTheOtherReportOfABundleWhoseFirstIsDecided()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim opt As String
        Dim x0, y0 As Integer
        TwoRegimes()
        opt = "[element][type]option[/type][optiontitle]Build[/optiontitle][optiontext]A wall.[/optiontext][optionpp]5[/optionpp][optionevent]-1[/optionevent][/element]"
        ' Both reports are of one bundle; the first was decided (its second option) before.
        g.HandyFunctionsObj.AddMessageForOne("[element][type]text[/type][text]The river rises.[/text][/element]" & opt & opt, 0, -1, 3, "", "Flood")
        g.HandyFunctionsObj.AddMessageForOne("[element][type]text[/type][text]The bridge holds.[/text][/element]" & opt, 0, -1, 3, "", "Bridge")
        g.Data.RegimeObj(0).MesChosen(0) = 2
        g.Data.RegimeObj(0).ResPts = 20
        g.EditObj.FromMessage = 0
        g.EditObj.PopupValue = 0
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        x0 = s.WindowX(0)
        y0 = s.WindowY(0)
        ' The second report in the bundle list (rows of 16 from 680,200), then DECIDE on its option.
        s.HandleMouseClick(x0 + 730, y0 + 224, 1)
        sr = s.HandleMouseClick(x0 + 760, y0 + 635, 1)
        Assert.True(sr.ClosePopUp)
        Assert.Equal(15, g.Data.RegimeObj(0).ResPts)
        Assert.Equal(1, g.Data.RegimeObj(0).MesChosen(1))
        Assert.Equal(2, g.Data.RegimeObj(0).MesChosen(0))
    End Sub

    <Fact>
    Public Sub AttackSetUpPicksTheAttackerAndAimsAtTheHex()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim p As Point
        Dim u, e As Integer
        u = TwoRegimes()
        e = g.Data.AddUnit(3, 2, 0)
        g.Data.UnitObj(e).Regime = 1
        g.Data.UnitObj(e).Historical = 0
        g.Data.AddSF(e)
        g.Data.SFObj(1).Type = 0
        g.Data.SFObj(1).People = 0
        g.Data.SFObj(1).Qty = 3
        g.Data.MapObj(0).HexObj(2, 2).Regime = 0
        g.Data.MapObj(0).HexObj(3, 2).Regime = 1
        g.Data.RegimeObj(0).RegimeRel(1) = 0
        g.Data.RegimeObj(1).RegimeRel(0) = 0
        g.SelectX = 3
        g.SelectY = 2
        g.EditObj.OrderType = 2
        g.EditObj.TempUnitList = New UnitList
        g.EditObj.PopupValue = 22
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        ' The own unit next to the target is offered; a click on it makes it an attacker.
        p = MouseCentre(s.WindowList(0), 10000 + u, -1)
        s.HandleMouseClick(s.WindowX(0) + p.X, s.WindowY(0) + p.Y, 1)
        Assert.True(g.EditObj.TempUnitList.CheckIfPresent(u))
        sr = s.HandleMouseClick(s.WindowX(0) + 600, s.WindowY(0) + 670, 1)
        Assert.True(sr.ClosePopUp)
        Assert.Equal(3, g.EditObj.TargetX)
        Assert.Equal(2, g.EditObj.TargetY)
        Assert.Equal(0, g.EditObj.TempUnitList.counter)
    End Sub

    ''' <summary>
    ''' Regime 0's unit at 2,2 attacks regime 1's at 3,2 as the attack set-up leaves it, the
    ''' countdown run out: the map's timer starts the battle and the battle pop-up (7) is fought
    ''' round by round to its end. Returns the pop-up screen.
    ''' </summary>
    Private Function FoughtBattle() As MessagePopUpScreenClass2
        Dim w As MapWindowClass2
        Dim s As MessagePopUpScreenClass2
        Dim wr As WindowReturnClass
        Dim p As Point
        Dim u, e, i As Integer
        u = TwoRegimes()
        g.Data.RuleVar(839) = 1
        ' A scenario of designer version 200 keeps battle reports; the turn loop has handed the
        ' turn to regime 0's player.
        g.Data.Designer = "200"
        g.EditObj.RealTurn = 0
        e = g.Data.AddUnit(3, 2, 0)
        g.Data.UnitObj(e).Regime = 1
        g.Data.UnitObj(e).Historical = 0
        g.Data.AddSF(e)
        g.Data.SFObj(1).Type = 0
        g.Data.SFObj(1).People = 0
        g.Data.SFObj(1).Qty = 3
        g.Data.SFObj(1).Rdn = 100
        g.Data.MapObj(0).HexObj(2, 2).Regime = 0
        g.Data.MapObj(0).HexObj(3, 2).Regime = 1
        For Each i In New Integer() {156, 143, 148, 144, 196, 199, 200, 210, 228, 229, 306, 363, 376, 388, 402, 404, 446, 203, 187, 308, 160, 123}
            SeList(i, 30)
        Next
        g.DC2AIObj = New DC2AIClass(g)
        w = New MapWindowClass2(g, 112, 0, -2)
        g.EditObj.OrderType = 2
        g.EditObj.TempUnitList = New UnitList
        g.EditObj.TempUnitList.add(u, -1, -1, -1)
        g.EditObj.TargetX = 3
        g.EditObj.TargetY = 2
        g.EditObj.TargetMap = 0
        g.EditObj.BattleTimerActive = True
        g.EditObj.BattleAnimNr = 2
        g.EditObj.BattleTimer = DateTime.Now.AddSeconds(-1)
        wr = w.handleTimer()
        Assert.Equal(5, wr.CommandType(0))
        Assert.Equal(7, g.EditObj.PopupValue)
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        For i = 1 To 40
            If g.TempCombat.BattleEnded > 0 Then Exit For
            p = PartCentre(s.WindowList(0), Function(o) TypeOf o Is TextButtonPartClass AndAlso CType(o, TextButtonPartClass).Descript.StartsWith("Click to initiate next Combat Round."))
            s.HandleMouseClick(s.WindowX(0) + p.X, s.WindowY(0) + p.Y, 1)
        Next
        Assert.True(g.TempCombat.BattleEnded > 0)
        Assert.True(g.TempCombat.CombatRound > 0)
        Return s
    End Function

    <Fact>
    Public Sub BattleStartsOnTheMapTimerAndIsFoughtToItsEndInThePopup()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim p As Point
        s = FoughtBattle()
        p = PartCentre(s.WindowList(0), Function(o) TypeOf o Is TextButtonPartClass AndAlso CType(o, TextButtonPartClass).Descript.StartsWith("Click to return to main screen."))
        sr = s.HandleMouseClick(s.WindowX(0) + p.X, s.WindowY(0) + p.Y, 1)
        Assert.True(sr.ClosePopUp)
        Assert.Equal(-1, g.EditObj.TargetX)
        Assert.Equal(0, g.EditObj.OrderType)
    End Sub

    <Fact>
    Public Sub BattleReportOpensFromTheBattleAndSwitchesItsViews()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim p As Point
        Dim views As List(Of Point)
        s = FoughtBattle()
        ' BAT.REP shows once the battle is over.
        p = PartCentre(s.WindowList(0), Function(o) TypeOf o Is TextButtonPartClass AndAlso CType(o, TextButtonPartClass).Descript = "Click to get the battle report.")
        sr = s.HandleMouseClick(s.WindowX(0) + p.X, s.WindowY(0) + p.Y, 1)
        Assert.True(sr.OpenPopUp)
        Assert.Equal(37, g.EditObj.PopupValue)
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        Assert.IsType(Of BattleReportWindowClass)(s.WindowList(0))
        ' The view buttons: Overview, Units, Troops, Mods, then the sides.
        For Each v In New Integer() {2, 3, 4, 1}
            views = PartCentres(s.WindowList(0), Function(o) TypeOf o Is TextButtonPartClass AndAlso CType(o, TextButtonPartClass).Descript = "")
            s.HandleMouseClick(s.WindowX(0) + views(v - 1).X, s.WindowY(0) + views(v - 1).Y, 1)
            Assert.Equal(v, g.EditObj.battleReport_Mode)
        Next
    End Sub

    <Fact>
    Public Sub PbemEndTurnGoesThroughTheChat()
        Dim s As PlayScreenClass2
        Dim sr As ScreenReturnClass
        Dim cx, cy As Integer
        TwoRegimes()
        g.Data.PBEM = True
        g.DC2AIObj = New DC2AIClass(g)
        s = New PlayScreenClass2(g, g.FormRef)
        ' END TURN at the bottom right opens the chat (1200x700, centred) in its end-turn mode.
        sr = s.HandleMouseClick(g.ScreenWidth - 100, g.ScreenHeight - 20, 1)
        Assert.Equal(0, sr.NewScreen)
        Assert.Equal(1, s.WindowCounter)
        cx = CInt((g.ScreenWidth - 1200) / 2)
        cy = CInt((g.ScreenHeight - 700) / 2)
        ' BACK (50,650) keeps the turn.
        sr = s.HandleMouseClick(cx + 100, cy + 665, 1)
        Assert.Equal(0, sr.NewScreen)
        Assert.Equal(0, s.WindowCounter)
        s.HandleMouseClick(g.ScreenWidth - 100, g.ScreenHeight - 20, 1)
        ' END TURN (525,650) hands the turn to the loop.
        sr = s.HandleMouseClick(cx + 600, cy + 665, 1)
        Assert.Equal(13, sr.NewScreen)
    End Sub

    <Fact>
    Public Sub HistoryReplaysTheOtherRegimesMove()
        Dim s As HistoryScreenClass2
        Dim sr As ScreenReturnClass
        Dim w As WindowClass
        Dim p As Point
        Dim u As Integer
        u = TwoRegimes()
        g.Data.FOWOn = False
        g.Data.ShrowdOn = False
        g.Data.RuleVar(839) = 1
        g.DC2AIObj = New DC2AIClass(g)
        ' Regime 1's history starts from the map as it is; then regime 0 moves its unit.
        g.HandyFunctionsObj.ClearHistory(1)
        g.HandyFunctionsObj.MakeMovePrediction(u, 2, 2, 0, True, False, False, False, False, 0, True, True)
        g.ProcessingObj.ExecuteMovement(u, 2, 2, 0, 3, 2, 0, False, False)
        Assert.Equal(3, g.Data.UnitObj(u).X)
        g.Data.Turn = 1
        s = New HistoryScreenClass2(g, g.FormRef)
        Assert.Equal(26, g.EditObj.OrderType)
        Assert.True(g.EditObj.HisForce(0).Value(2, 2) > 0)
        ' The slider's right end runs the replay to its last step.
        w = s.WindowList(1)
        p = PartCentre(w, Function(o) TypeOf o Is NumberSliderSubPartClass2)
        s.HandleMouseClick(s.WindowX(1) + p.X + 175, s.WindowY(1) + p.Y + 10, 1)
        ' -9999: no unit seen there.
        Assert.Equal(-9999, g.EditObj.HisForce(0).Value(2, 2))
        Assert.True(g.EditObj.HisForce(0).Value(3, 2) > 0)
        ' The back button at 3,3 returns to the play screen.
        sr = s.HandleMouseClick(s.WindowX(1) + 20, s.WindowY(1) + 20, 1)
        Assert.Equal(11, sr.NewScreen)
        Assert.Equal(0, g.EditObj.OrderType)
    End Sub

    <Fact>
    Public Sub CreditsCloseOnEscapeButNotOnAClickBesideOk()
        Dim w As New ATCreditsInfoWindowClass(g)
        Assert.Equal(6, w.HandleKeyPress(27).CommandType(0))
        Assert.False(w.HandleMouseClick(10, 10, 1).Flag)
    End Sub

    <Fact>
    Public Sub EventScreenButtonLeadsBackToThePlayScreen()
        Dim s As EventScreenClass
        g.Data.RuleVar(839) = 1
        s = New EventScreenClass(g, g.FormRef)
        Assert.Equal("EVENTS", g.EditObj.QuestionText)
        ' The BACK button (350,150 in the centred 800x200 window).
        Assert.Equal(11, s.HandleMouseClick(s.WindowX(0) + 400, s.WindowY(0) + 165, 1).NewScreen)
        g.Data.RuleVar(839) = 0
        Assert.Equal(3, s.HandleKeyPress(32).NewScreen)
    End Sub

    <Fact>
    Public Sub StartMenuLoadsAScenarioForItsSetUpAndASavedTurnIntoPlay()
        Dim s As FirstScreenClass2
        Dim dir As String
        TwoRegimes()
        g.Data.RuleVar(839) = 1
        dir = g.AppPath & "scenarios/"
        Directory.CreateDirectory(dir)
        g.Data.Round = 0
        g.Data.serialize(dir & "tgfx_a.se1")
        ' A game saved during the human turn of round 2 (product 6: no SE log tables to trim).
        g.Data.Product = 6
        g.Data.Round = 2
        g.Data.InTurn = True
        g.Data.serialize(dir & "tgfx_b.se1")
        Try
            g.EditObj.ShowInitialMenu = True
            s = New FirstScreenClass2(g, g.FormRef, True)
            Assert.Equal(12, s.HandleMouseClick(MouseCentre(s, 1).X, MouseCentre(s, 1).Y, 1).NewScreen)
            Assert.Equal(0, g.Data.Round)
            Assert.False(g.EditObj.ShowInitialMenu)
            g.EditObj.ShowInitialMenu = True
            s = New FirstScreenClass2(g, g.FormRef, True)
            Assert.Equal(11, s.HandleMouseClick(MouseCentre(s, 2).X, MouseCentre(s, 2).Y, 1).NewScreen)
            Assert.Equal(2, g.Data.Round)
            Assert.Equal(2, g.SelectX)
        Finally
            File.Delete(dir & "tgfx_a.se1")
            File.Delete(dir & "tgfx_b.se1")
        End Try
    End Sub

    ''' <summary>
    ''' Centre of the screen's mouse region with data d.
    ''' </summary>
    Private Function MouseCentre(ByVal s As ScreenClass, ByVal d As Integer) As Point
        Dim i As Integer
        For i = 0 To s.MouseCounter
            If s.MouseData(i) = d Then Return New Point(s.MouseRect(i).X + CInt(s.MouseRect(i).Width / 2), s.MouseRect(i).Y + CInt(s.MouseRect(i).Height / 2))
        Next
        Throw New Exception("no such region")
    End Function

    ''' <summary>
    ''' The centre of hex x, y in a map part at zoom 0 with the corner at 0, 0.
    ''' </summary>
    Private Function HexCentre(ByVal x As Integer, ByVal y As Integer) As Point
        If x Mod 2 = 1 Then Return New Point(x * 53 + 32, y * 48 + 48)
        Return New Point(x * 53 + 32, y * 48 + 24)
    End Function

    <Fact>
    Public Sub EditorMapToolsPaintAHexAndFillTheLandscapeAroundIt()
        Dim s As SimpleEditScreenClass
        Dim y As Integer
        Dim p As Point
        TwoRegimes()
        g.Data.Round = 0
        g.Data.AddLandscapeType()
        g.Data.AddLandscapeType()
        g.Data.LandscapeTypeObj(2).Red = 200
        g.Data.LandscapeTypeObj(2).Green = 180
        g.Data.LandscapeTypeObj(2).Blue = 40
        g.EditObj.Zoom = 0
        g.CornerX = 0
        g.CornerY = 0
        s = New SimpleEditScreenClass(g, g.FormRef)
        ' The Map tab (426,8) puts the map tools at 0,50 and the map at 0,350. In the tools: Terrain
        ' (20,50), then landscape 1 in the list (150,50; rows of 16) and One Hex (w-140,50).
        s.HandleMouseClick(470, 25, 1)
        s.HandleMouseClick(60, 50 + 65, 1)
        ' Terrain starts with the first landscape, so the map can be clicked at once.
        p = HexCentre(4, 4)
        s.HandleMouseClick(p.X, 350 + p.Y, 1)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(4, 4).LandscapeType)
        s.HandleMouseClick(200, 50 + 74, 1)
        s.HandleMouseClick(g.ScreenWidth - 80, 50 + 65, 1)
        ' A wall of landscape 1 down column 2, hex by hex.
        For y = 0 To 4
            p = HexCentre(2, y)
            s.HandleMouseClick(p.X, 350 + p.Y, 1)
            Assert.Equal(1, g.Data.MapObj(0).HexObj(2, y).LandscapeType)
        Next
        ' Landscape 2 and Fill (w-140,90) from hex 0,0 take the land up to the wall.
        s.HandleMouseClick(200, 50 + 90, 1)
        s.HandleMouseClick(g.ScreenWidth - 80, 50 + 105, 1)
        p = HexCentre(0, 0)
        s.HandleMouseClick(p.X, 350 + p.Y, 1)
        Assert.Equal(2, g.Data.MapObj(0).HexObj(1, 4).LandscapeType)
        Assert.Equal(1, g.Data.MapObj(0).HexObj(2, 2).LandscapeType)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(3, 2).LandscapeType)
        ' And the map shows it.
        p = HexCentre(1, 3)
        Assert.Equal(Color.FromArgb(255, 200, 180, 40).ToArgb(), s.WindowList(s.WindowCounter).SubPartList(0).OwnBitmap.GetPixel(p.X, p.Y).ToArgb())
    End Sub

    ''' <summary>
    ''' A height fill from hex 0,0 (height 0, its neighbours at 3) to height 1 leaves the rest of the
    ''' map alone: column 3 at 5 and column 4 at 7 already keep within 3 of every neighbour.
    ''' </summary>
    <Fact>
    Public Sub HeightFillLeavesHexesThatFitTheirNeighboursAlone()
        Dim w As MapWindowClass
        Dim p As Point
        Dim x, y As Integer
        TwoRegimes()
        g.Data.Round = 0
        For x = 0 To 4
            For y = 0 To 4
                g.Data.MapObj(0).HexObj(x, y).HeightLevel = 3
            Next
        Next
        For y = 0 To 4
            g.Data.MapObj(0).HexObj(3, y).HeightLevel = 5
            g.Data.MapObj(0).HexObj(4, y).HeightLevel = 7
        Next
        g.Data.MapObj(0).HexObj(0, 0).HeightLevel = 0
        g.EditObj.Zoom = 0
        g.CornerX = 0
        g.CornerY = 0
        w = New MapWindowClass(g)
        g.EditObj.PencilType = 12
        g.EditObj.PencilMode = 1
        g.EditObj.PencilData1 = 0
        g.EditObj.PencilData2 = 1
        p = HexCentre(0, 0)
        w.HandleMouseClick(p.X, p.Y, 1)
        Assert.Equal(1, g.Data.MapObj(0).HexObj(0, 0).HeightLevel)
        Assert.Equal(3, g.Data.MapObj(0).HexObj(1, 1).HeightLevel)
        Assert.Equal(5, g.Data.MapObj(0).HexObj(3, 2).HeightLevel)
        Assert.Equal(7, g.Data.MapObj(0).HexObj(4, 2).HeightLevel)
    End Sub

    <Fact>
    Public Sub SimpleEditorRegimesTabAddsAndReordersARegime()
        Dim s As SimpleEditScreenClass
        Dim sw As Integer
        TwoRegimes()
        g.Data.Round = 0
        s = New SimpleEditScreenClass(g, g.FormRef)
        sw = g.ScreenWidth
        ' The bar's Regimes tab (114,8) swaps the dashboard for the regimes panel at 0,50.
        s.HandleMouseClick(150, 25, 1)
        Assert.Equal(100, g.EditObj.SimpleEditWindow)
        Assert.IsType(Of SimpleEditRegimeWindowClass)(s.WindowList(s.WindowCounter))
        ' Add (w-210,30), then AI / Human (w-210,280) and Move Up (w-210,110) on the new one.
        s.HandleMouseClick(sw - 120, 50 + 45, 1)
        Assert.Equal(2, g.Data.RegimeCounter)
        s.HandleMouseClick(sw - 120, 50 + 295, 1)
        Assert.True(g.Data.RegimeObj(2).AI)
        g.Data.RegimeObj(2).Name = "East"
        s.HandleMouseClick(sw - 120, 50 + 125, 1)
        Assert.Equal("East", g.Data.RegimeObj(1).Name)
        Assert.True(g.Data.RegimeObj(1).AI)
        Assert.Equal("South", g.Data.RegimeObj(2).Name)
    End Sub

    <Fact>
    Public Sub SimpleEditorUnitsTabRaisesAUnitInTheHexChosenOnTheMap()
        Dim s As SimpleEditScreenClass
        Dim p As Point
        Dim before As Integer
        TwoRegimes()
        g.Data.Round = 0
        g.Data.MapObj(0).HexObj(3, 1).Regime = 1
        g.EditObj.Zoom = 0
        g.CornerX = 0
        g.CornerY = 0
        g.EditObj.PencilType = 0
        s = New SimpleEditScreenClass(g, g.FormRef)
        ' The Units tab (530,8) puts the unit panel at 0,50 and the map at 0,350.
        s.HandleMouseClick(580, 25, 1)
        Assert.IsType(Of MapWindowClass)(s.WindowList(s.WindowCounter))
        p = HexCentre(3, 1)
        s.HandleMouseClick(p.X, 350 + p.Y, 1)
        Assert.Equal(3, g.SelectX)
        Assert.Equal(1, g.SelectY)
        before = g.Data.UnitCounter
        ' New Unit (w-290,50) raises a unit of the hex's owner there.
        s.HandleMouseClick(g.ScreenWidth - 225, 50 + 65, 1)
        Assert.Equal(before + 1, g.Data.UnitCounter)
        Assert.Equal(1, g.Data.UnitObj(g.Data.UnitCounter).Regime)
        Assert.Equal(3, g.Data.UnitObj(g.Data.UnitCounter).X)
        Assert.Equal(g.Data.UnitCounter, g.EditObj.UnitSelected)
    End Sub

    ''' <summary>
    ''' Two figurines of one sheet row (60x120, opaque on its left half only), the second 30 px right
    ''' of the first, both shown mirrored by Show mirrored: where they overlap only the first is
    ''' drawn opaque, so a click there picks it and dragging moves it.
    ''' </summary>
    <Fact>
    Public Sub FigurineEditorPicksTheFigurineDrawnUnderTheClickWhenAllAreMirrored()
        Dim w As SimpleDynamicGfxWindow
        Dim gfx As StringListClass
        Dim dir As String = BitmapStore.GraphicsPath & "twfig/"
        Dim sheet As New Bitmap(60, 120, Imaging.PixelFormat.Format32bppArgb)
        Dim gr As Graphics
        Dim c As Integer
        IO.Directory.CreateDirectory(dir)
        Try
            gr = Graphics.FromImage(sheet)
            gr.FillRectangle(Brushes.Black, 0, 0, 30, 120)
            gr.Dispose()
            sheet.Save(dir & "half.png", Imaging.ImageFormat.Png)
            g.Data = New DataClass(4, 4)
            g.Data.Product = 6
            g.Data.AddSFType()
            g.Data.AddEventPic("twfig/half.png")
            g.Data.AddStringList()
            g.Data.AddStringList()
            gfx = g.Data.StringListObj(g.Data.StringListCounter)
            For c = 0 To 10
                gfx.AddCol(c, "c" & c.ToString)
            Next
            gfx.AddRowWithData("101", "1", "0", "0", "60", "120", "1", "15", "1", "", "half.png")
            g.Data.RuleVar(728) = g.Data.StringListCounter
            g.Data.SFTypeObj(0).FigurinesList.Add(101, 0, 100, 200, 100, 0, 0, False, False)
            g.Data.SFTypeObj(0).FigurinesList.Add(101, 0, 130, 200, 100, 0, 0, False, False)
            g.EditObj.TempSFType = 0
            w = New SimpleDynamicGfxWindow(g)
            ' Show mirrored (450,94), then a click in the preview (20,70) at 145,140 and a drag of 10.
            w.HandleMouseClick(460, 100, 1)
            w.HandleMouseClick(20 + 145, 70 + 140, 1)
            w.HandleMouseMove(20 + 155, 70 + 140)
            Assert.Equal(110, g.Data.SFTypeObj(0).FigurinesList.Data1(0))
            Assert.Equal(130, g.Data.SFTypeObj(0).FigurinesList.Data1(1))
            w.Dispose()
        Finally
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

End Class
