''' <summary>
''' The pop-up screens' windows (MessagePopUpScreenClass2 and the classic MessagePopUpScreenClass),
''' each reached the way the program reaches it: from the play screen, the map or the battle.
''' </summary>
Public Class PopupTests
    Implements IDisposable

    Private g As GameClass = SEScenario.MakeWar(6, 5)

    Public Sub Dispose() Implements IDisposable.Dispose
        g.FormRef.Dispose()
    End Sub

    ''' <summary>
    ''' Centre of the first part of window w for which pick is true.
    ''' </summary>
    Private Function Part(ByVal w As WindowClass, ByVal pick As Func(Of Object, Boolean)) As Point
        Dim i As Integer
        For i = 0 To w.SubPartCounter
            If pick(w.SubPartList(i)) Then Return New Point(w.SubPartX(i) + CInt(w.SubPartW(i) / 2), w.SubPartY(i) + CInt(w.SubPartH(i) / 2))
        Next
        Throw New Exception("no such part")
    End Function

    ''' <summary>
    ''' A click on the button with tooltip tip of the pop-up screen's window.
    ''' </summary>
    Private Function ClickButton(ByVal s As ScreenClass, ByVal tip As String) As ScreenReturnClass
        Dim p As Point = Part(s.WindowList(0), Function(o) TypeOf o Is TextButtonPartClass AndAlso CType(o, TextButtonPartClass).Descript.StartsWith(tip))
        Return s.HandleMouseClick(s.WindowX(0) + p.X, s.WindowY(0) + p.Y, 1)
    End Function

    ''' <summary>
    ''' A click on row row (0 the first) of the pop-up screen's list (16 px rows under its header row).
    ''' </summary>
    Private Sub ClickRow(ByVal s As ScreenClass, ByVal row As Integer)
        Dim i As Integer
        For i = 0 To s.WindowList(0).SubPartCounter
            If TypeOf s.WindowList(0).SubPartList(i) Is ListSubPartClass Then
                s.HandleMouseClick(s.WindowX(0) + s.WindowList(0).SubPartX(i) + 60, s.WindowY(0) + s.WindowList(0).SubPartY(i) + 16 * (row + 1) + 8, 1)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Regime 0's units 0 at 1,2 and 1 at 2,2 in the scenario as set up so far, loaded as the game
    ''' loop loads it, and the map of the play screen with move orders on the left click (as the
    ''' scenario's order bar sets them).
    ''' </summary>
    Private Function MoveMap() As MapWindowClass2
        SEScenario.AddTroops(g, 0, 1, 2, 0, 5)
        SEScenario.AddTroops(g, 0, 2, 2, 0, 5)
        g.Data.RuleVar(701) = 1
        g.Data.LandscapeTypeObj(0).MoveCost(g.Data.SFTypeObj(0).MoveType) = 20
        g.Data.serialize(AppDomain.CurrentDomain.BaseDirectory & "tpopup.se1")
        g.Data.LoadGame = AppDomain.CurrentDomain.BaseDirectory & "tpopup.se1"
        g.HandyFunctionsObj.LoadGameNow()
        File.Delete(AppDomain.CurrentDomain.BaseDirectory & "tpopup.se1")
        g.EditObj.udsUnitOrderMode = 1
        g.EditObj.Zoom = 0
        Return New MapWindowClass2(g, 112, 0, -2)
    End Function

    <Fact>
    Public Sub CardSetOffByAMoveIsPlayedOnTheUnitThePlayerPicks()
        Dim w As MapWindowClass2
        Dim s As MessagePopUpScreenClass2
        Dim wr As WindowReturnClass
        Dim sr As ScreenReturnClass
        Dim pre, ev As Integer
        ' The card of hex 2,1: its pre-event offers unit 0, its event names the unit it is played
        ' on (TempVar 5).
        pre = EventTests.NewEvent(g, "offer")
        EventTests.Exec(g, pre, 102, 0)
        ev = EventTests.NewEvent(g, "name")
        EventTests.Exec(g, ev, 185, 0, "Chosen", "", 0)
        g.Data.EventObj(ev).CommandList(0).Data(0, 4) = "1"
        g.Data.EventObj(ev).CommandList(0).Data(0, 5) = "5"
        g.Data.AddActionCard()
        g.Data.ActionCardObj(0).UnitSelect = True
        g.Data.ActionCardObj(0).PreExecuteEvent = pre
        g.Data.ActionCardObj(0).ExecuteEvent = ev
        g.Data.ActionCardObj(0).PPCost = 4
        g.Data.RegimeObj(0).ResPts = 10
        g.Data.MapObj(0).HexObj(2, 1).CardUponConquest = 0
        w = MoveMap()
        ' Unit 1 (hex 2,2 at 138,120) moves to hex 2,1 (at 138,72).
        w.HandleMouseClick(138, 120, 1)
        wr = w.HandleMouseClick(138, 72, 2)
        Assert.Equal(1, g.Data.UnitObj(1).Y)
        Assert.Equal(3, g.EditObj.PopupValue)
        Assert.Equal(14, wr.CommandData(wr.Counter))
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        ' PLAY waits for a unit; the one offered is picked.
        ClickButton(s, "Play the card")
        Assert.Equal(0, g.EditObj.DoCardSlot)
        ClickRow(s, 0)
        sr = ClickButton(s, "Play the card")
        Assert.True(sr.ClosePopUp)
        Assert.Equal("Chosen", g.Data.UnitObj(0).Name)
        Assert.Equal("Unit1", g.Data.UnitObj(1).Name)
        Assert.Equal(6, g.Data.RegimeObj(0).ResPts)
        Assert.Equal(-1, g.EditObj.DoCardSlot)
    End Sub

    <Fact>
    Public Sub OfficerIsAppointedFromThePoolPopupOfThePlayScreen()
        Dim ps As PlayScreenClass2
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim hq As Integer
        hq = SEScenario.AddTroops(g, 0, 2, 2, 0, 5)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.HistoricalUnitObj(0).CommanderName = "Old Guard"
        g.Data.HistoricalUnitObj(0).TempRegime = 0
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(1).CommanderName = "Young Blood"
        g.Data.HistoricalUnitObj(1).Pool = True
        g.Data.HistoricalUnitObj(1).TempRegime = 0
        g.Data.HistoricalUnitObj(1).PP = 5
        g.Data.RuleVar(904) = 10
        g.Data.RegimeObj(0).ResPts = 40
        g.DC2AIObj = New DC2AIClass(g)
        ps = New PlayScreenClass2(g, g.FormRef)
        ' OFFICER asks for an own unit selected first.
        sr = ps.HandleMouseClick(g.ScreenWidth - 245, g.ScreenHeight - 18, 1)
        Assert.False(sr.OpenPopUp)
        g.EditObj.UnitSelected = hq
        sr = ps.HandleMouseClick(g.ScreenWidth - 245, g.ScreenHeight - 18, 1)
        Assert.True(sr.OpenPopUp)
        Assert.Equal(14, sr.NewScreen)
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        Assert.IsType(Of OfficerPoolPopupClass)(s.WindowList(0))
        ' The one pool officer is chosen; APPOINT costs 10 + 5 PP and reports the new command.
        s.HandleMouseClick(s.WindowX(0) + 550, s.WindowY(0) + 34 + 8, 1)
        sr = ClickButton(s, "Click to swap officer")
        Assert.Equal("Young Blood", g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).CommanderName)
        Assert.Equal(25, g.Data.RegimeObj(0).ResPts)
        Assert.True(sr.OpenPopUp)
        Assert.Equal(0, g.EditObj.PopupValue)
    End Sub

    <Fact>
    Public Sub PoolOfficersInfoIsThatOfficersFullInformation()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim hq As Integer
        hq = SEScenario.AddTroops(g, 0, 2, 2, 0, 5)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.HistoricalUnitObj(0).CommanderName = "Old Guard"
        g.Data.AddHistoricalUnit()
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(2).CommanderName = "Young Blood"
        g.Data.HistoricalUnitObj(2).Pool = True
        g.Data.HistoricalUnitObj(2).TempRegime = 0
        g.EditObj.OrderUnit = hq
        g.EditObj.PopupValue = 45
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        s.HandleMouseClick(s.WindowX(0) + 550, s.WindowY(0) + 34 + 8, 1)
        ' The pool officer's panel (right, from 760) asks for its officer's information.
        sr = s.HandleMouseClick(s.WindowX(0) + 900, s.WindowY(0) + 60, 1)
        Assert.True(sr.OpenPopUp)
        Assert.Equal(4, g.EditObj.PopupValue)
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        Assert.Equal(2, CType(s.WindowList(0), OfficerInfoWindowClass).His)
        Assert.Equal(-1, g.EditObj.OfficerHisOverrule)
        Assert.True(s.HandleKeyPress(27).ClosePopUp)
    End Sub

    <Fact>
    Public Sub OfficerPoolOpensForAUnitThatIsNoHQWhenThePoolIsEmpty()
        Dim s As MessagePopUpScreenClass2
        g.EditObj.OrderUnit = SEScenario.AddTroops(g, 0, 2, 2, 0, 5)
        g.EditObj.PopupValue = 45
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        Assert.True(ClickButton(s, "Click to return to main screen.").ClosePopUp)
    End Sub

    ''' <summary>
    ''' Regime 0's unit at 2,2 attacks regime 1's at 3,2 as the attack set-up leaves it; the map's
    ''' timer opens the battle pop-up (7). Returns that pop-up screen before the first round.
    ''' </summary>
    Private Function Battle() As MessagePopUpScreenClass2
        Dim w As MapWindowClass2
        Dim a As Integer
        a = SEScenario.AddTroops(g, 0, 2, 2, 0, 20)
        SEScenario.AddTroops(g, 1, 3, 2, 0, 3)
        g.Data.RuleVar(839) = 1
        g.Data.Designer = "200"
        g.EditObj.RealTurn = 0
        g.DC2AIObj = New DC2AIClass(g)
        w = New MapWindowClass2(g, 112, 0, -2)
        g.EditObj.OrderType = 2
        g.EditObj.TempUnitList = New UnitList
        g.EditObj.TempUnitList.add(a, -1, -1, -1)
        g.EditObj.TargetX = 3
        g.EditObj.TargetY = 2
        g.EditObj.TargetMap = 0
        g.EditObj.BattleTimerActive = True
        g.EditObj.BattleAnimNr = 2
        g.EditObj.BattleTimer = DateTime.Now.AddSeconds(-1)
        w.handleTimer()
        Assert.Equal(7, g.EditObj.PopupValue)
        Return New MessagePopUpScreenClass2(g, g.FormRef)
    End Function

    <Fact>
    Public Sub CombatDetailIsTheBattlesReportAndLeadsBackToTheBattle()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim i As Integer
        s = Battle()
        For i = 1 To 40
            If g.TempCombat.BattleEnded > 0 Then Exit For
            ClickButton(s, "Click to initiate next Combat Round.")
        Next
        ClickButton(s, "Click to get deepest detail level.")
        Assert.Equal(8, g.EditObj.PopupValue)
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        Assert.IsType(Of BattleReportWindowClass)(s.WindowList(0))
        sr = ClickButton(s, "Click to return to regular combat screen")
        Assert.True(sr.OpenPopUp)
        Assert.Equal(7, g.EditObj.PopupValue)
    End Sub

    <Fact>
    Public Sub CombatDetailWhileTheBattleIsFoughtLeadsBackToIt()
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        s = Battle()
        ClickButton(s, "Click to get deepest detail level.")
        ' No report before the battle ends: the question pop-up names it, and CLOSE goes back.
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        Assert.Equal("COMBAT DETAIL", g.EditObj.QuestionText)
        sr = s.HandleKeyPress(32)
        Assert.True(sr.OpenPopUp)
        Assert.Equal(7, g.EditObj.PopupValue)
    End Sub

    <Fact>
    Public Sub HexEventShowsThePageItSetWhoseButtonRunsItsEvent()
        Dim w As MapWindowClass2
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        Dim ev, ev2 As Integer
        ' Event 506 of SE_Present sets a page with a button running the second event.
        ev2 = EventTests.NewEvent(g, "dig")
        EventTests.Exec(g, ev2, 185, 1, "Diggers", "", 0)
        ev = EventTests.NewEvent(g, "ruins")
        g.Data.EventObj(ev).LibId.libSlot = 2
        g.Data.EventObj(ev).LibId.id = 506
        EventTests.Exec(g, ev, 266, "[element][type]text[/type][x]10[/x][y]10[/y][text]Old ruins.[/text][/element][element][type]button[/type][x]10[/x][y]60[/y][w]150[/w][h]30[/h][text]DIG[/text][value]" & ev2.ToString & "[/value][/element]", 0)
        w = MoveMap()
        w.HandleMouseClick(138, 120, 1)
        Assert.Equal(1, g.EditObj.OrderType)
        ' Hex 3,2 (at 191,144) is special to this move; a right click runs its event.
        g.EditObj.TempValueSpecial(0).Value(3, 2) = 2
        w.HandleMouseClick(191, 144, 2)
        Assert.Equal(21, g.EditObj.PopupValue)
        Assert.Equal(2, g.Data.UnitObj(1).X)
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        Assert.Equal("", g.EditObj.UDSpopupText)
        ' The page sits at 20,20 in the window; DIG runs its event and, with no new page, closes.
        sr = s.HandleMouseClick(s.WindowX(0) + 20 + 80, s.WindowY(0) + 20 + 75, 1)
        Assert.Equal("Diggers", g.Data.UnitObj(1).Name)
        Assert.True(sr.ClosePopUp)
    End Sub

    <Fact>
    Public Sub CardsInHandComeBackAfterTheHexOfOrder23()
        Dim ps As PlayScreenClass2
        Dim s As MessagePopUpScreenClass2
        Dim sr As ScreenReturnClass
        g.Data.AddActionCard()
        g.Data.ActionCardObj(0).Title = "Dear"
        g.Data.ActionCardObj(0).PPCost = 50
        g.Data.AddActionCard()
        g.Data.ActionCardObj(1).Title = "Flood"
        g.Data.ActionCardObj(1).PPCost = 5
        g.Data.ActionCardObj(1).AreaSlot = 0
        g.Data.ActionCardObj(1).AreaValue = 7
        g.Data.RegimeObj(0).AddActionCard(0)
        g.Data.RegimeObj(0).AddActionCard(1)
        g.Data.RegimeObj(0).ResPts = 20
        g.Data.MapObj(0).HexObj(3, 1).AreaCode(0) = 7
        g.SelectX = 4
        g.SelectY = 4
        g.DC2AIObj = New DC2AIClass(g)
        ps = New PlayScreenClass2(g, g.FormRef)
        sr = ps.HandleMouseClick(g.ScreenWidth - 405, g.ScreenHeight - 18, 1)
        Assert.True(sr.OpenPopUp)
        Assert.Equal(14, g.EditObj.PopupValue)
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        ' The first card costs more than the regime has: PLAY does nothing.
        ClickRow(s, 0)
        sr = ClickButton(s, "Play the chosen card.")
        Assert.False(sr.OpenPopUp)
        Assert.Equal(1, g.Data.RegimeObj(0).ActionCardCounter)
        ' The second asks for a hex with area code 7 (order 23); the only one is preselected.
        ClickRow(s, 1)
        sr = ClickButton(s, "Play the chosen card.")
        Assert.Equal(10, sr.NewScreen)
        Assert.Equal(23, g.EditObj.OrderType)
        s = New MessagePopUpScreenClass(g, g.FormRef)
        s.HandleMouseClick(s.WindowX(0) + 800, s.WindowY(0) + 650, 1)
        Assert.Equal(14, g.EditObj.PopupValue)
        Assert.Equal(15, g.Data.RegimeObj(0).ResPts)
        s = New MessagePopUpScreenClass(g, g.FormRef)
        Assert.IsType(Of ActionCardWindowClass)(s.WindowList(0))
        Assert.Equal(0, g.Data.RegimeObj(0).ActionCardCounter)
        sr = ClickButton(s, "Click to return.")
        Assert.True(sr.ClosePopUp)
        Assert.Equal(0, g.EditObj.OrderType)
    End Sub

    <Fact>
    Public Sub ClassicQuestionPopupAsksOnOnePageOrPagesALongQuestion()
        Dim s As MessagePopUpScreenClass
        Dim sr As ScreenReturnClass
        ' A pop-up value with no window of its own.
        g.EditObj.PopupValue = 2
        g.EditObj.QuestionText = ""
        s = New MessagePopUpScreenClass(g, g.FormRef)
        Assert.IsType(Of FlexMessageWindowClass)(s.WindowList(0))
        Assert.Equal("MESSAGE", g.EditObj.QuestionText)
        ' Its one answer, CLOSE (250,100), closes the pop-up.
        sr = s.HandleMouseClick(s.WindowX(0) + 300, s.WindowY(0) + 118, 1)
        Assert.Equal(1, g.EditObj.AnswerChosen)
        Assert.True(sr.ClosePopUp)
        g.EditObj.QuestionText = String.Join(" ", Enumerable.Repeat("The river rises and the bridges go under the water.", 8))
        s = New MessagePopUpScreenClass(g, g.FormRef)
        Assert.IsType(Of FlexMessageWindowClass2)(s.WindowList(0))
    End Sub
End Class
