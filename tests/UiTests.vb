Imports System.Drawing.Imaging

Public Class UiTests

    ''' <summary>
    ''' The message window with one answer (ATFlexMessageWindowClass) on a plain screen, at the
    ''' place the pop-up screen gives it.
    ''' </summary>
    Private Function ScreenWithMessage(ByVal g As GameClass, ByRef wx As Integer, ByRef wy As Integer) As ScreenClass
        Dim s As New ScreenClass(g, -1, g.FormRef)
        Dim w As WindowClass
        g.EditObj.QuestionText = "Supplies arrived."
        g.EditObj.AnswerCount = 1
        g.EditObj.AnswerText(1) = "OK"
        g.EditObj.AnswerTextMouseOver(1) = "Close the message"
        w = New ATFlexMessageWindowClass(g)
        wx = 240
        wy = 284
        s.AddWindow(w, wx, wy, w.OwnBitmap.Width, w.OwnBitmap.Height)
        Return s
    End Function

    <Fact>
    Public Sub ClickOnThePopUpAnswerClosesThePopUpWithThatAnswer()
        Dim g As GameClass = TestGame.MakeGame()
        Dim f As Form1 = g.FormRef
        Dim below As New ScreenClass(g, -1, f)
        Dim popup As ScreenClass
        Dim sr As ScreenReturnClass
        Dim wx As Integer
        Dim wy As Integer
        g.EditObj.PopupValue = 2
        f.StoredScreeny = below
        popup = New MessagePopUpScreenClass2(g, f)
        wx = popup.WindowX(0)
        wy = popup.WindowY(0)
        ' Beside the button: nothing happens.
        sr = popup.HandleMouseClick(wx + 20, wy + 20, 1)
        Assert.False(sr.ClosePopUp)
        Assert.False(sr.flag)
        ' On the button (at 350,150 in the window, 100 by 36): the answer is kept and the pop-up closes.
        g.EditObj.AnswerChosen = 0
        sr = popup.HandleMouseClick(wx + 400, wy + 168, 1)
        Assert.True(sr.ClosePopUp)
        Assert.Equal(0, sr.NewScreen)
        Assert.Equal(1, g.EditObj.AnswerChosen)
    End Sub

    <Fact>
    Public Sub Form1ClosesThePopUpClickedAwayAndReturnsToTheScreenBelow()
        Dim g As GameClass = TestGame.MakeGame()
        Dim f As Form1 = g.FormRef
        Dim below As New ScreenClass(g, -1, f)
        Dim refreshed As Boolean = False
        StartTests.StartedForm(f)
        g.EditObj.PopupValue = 2
        g.EditObj.MyDelegate = Sub() refreshed = True
        f.StoredScreeny = below
        f.Screeny = New MessagePopUpScreenClass2(g, f)
        StartTests.MouseDown(f, f.Screeny.WindowX(0) + 400, f.Screeny.WindowY(0) + 168)
        Assert.Same(below, f.Screeny)
        Assert.Null(f.StoredScreeny)
        Assert.True(refreshed)
        Assert.Equal(1, g.EditObj.AnswerChosen)
    End Sub

    <Fact>
    Public Sub TooltipComesFromTheScreenRegionElseTheWindowUnderThePointer()
        Dim g As GameClass = TestGame.MakeGame()
        Dim wx As Integer
        Dim wy As Integer
        Dim s As ScreenClass = ScreenWithMessage(g, wx, wy)
        s.AddMouse(New Rectangle(10, 10, 100, 20), "Turn", "Ends the turn", 1)
        s.HandleTooltip(50, 20)
        Assert.Equal("Turn", g.EditObj.TipTitle)
        Assert.Equal("Ends the turn", g.EditObj.TipText)
        Assert.True(g.EditObj.TipButton)
        ' The window's region (350,150 100 by 35 in the window) in screen coordinates.
        s.HandleTooltip(wx + 400, wy + 168)
        Assert.Equal("Close the message", g.EditObj.TipText)
        ' Inside the window but outside its regions: the tip is gone.
        s.HandleTooltip(wx + 20, wy + 20)
        Assert.Equal("", g.EditObj.TipText)
        Assert.False(g.EditObj.TipButton)
    End Sub

    <Fact>
    Public Sub ScreenPaintPutsEachWindowsPictureAtItsPlace()
        Dim g As GameClass = TestGame.MakeGame()
        Dim s As New ScreenClass(g, -1, g.FormRef)
        Dim w As New WindowClass(g, 20, 10)
        Dim gr As Graphics = Graphics.FromImage(w.OwnBitmap)
        Dim frame As Bitmap
        DrawMod.DrawBlock(gr, 0, 0, 20, 10, 200, 30, 40)
        gr.Dispose()
        s.AddWindow(w, 30, 40, 20, 10)
        frame = s.Paint()
        Assert.Equal(Color.FromArgb(255, 200, 30, 40).ToArgb(), frame.GetPixel(35, 45).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), frame.GetPixel(29, 45).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), frame.GetPixel(50, 45).ToArgb())
    End Sub

    <Fact>
    Public Sub DoubleSizeCopyMakesEveryPixelTwoByTwo()
        Dim src As New Bitmap(2, 1, PixelFormat.Format32bppPArgb)
        Dim dest As New Bitmap(4, 2, PixelFormat.Format32bppPArgb)
        Dim red As Integer = Color.FromArgb(255, 220, 10, 10).ToArgb()
        Dim blue As Integer = Color.FromArgb(255, 10, 10, 220).ToArgb()
        src.SetPixel(0, 0, Color.FromArgb(red))
        src.SetPixel(1, 0, Color.FromArgb(blue))
        DrawMod.CopyPerLine_DOUBLE(src, dest, 0, 0, 2, 1, 0, 0)
        Assert.Equal(red, dest.GetPixel(0, 0).ToArgb())
        Assert.Equal(red, dest.GetPixel(1, 1).ToArgb())
        Assert.Equal(blue, dest.GetPixel(2, 0).ToArgb())
        Assert.Equal(blue, dest.GetPixel(3, 1).ToArgb())
    End Sub

    <Fact>
    Public Sub MissingArtIsABlankPictureAndPresentArtKeepsItsZoomLevels()
        Dim g As GameClass = TestGame.MakeGame()
        Dim dir As String = BitmapStore.GraphicsPath & "tstart/"
        Dim art As New Bitmap(8, 4, PixelFormat.Format32bppArgb)
        Dim missing As Integer
        Dim present As Integer
        Dim blank As Bitmap
        missing = BitmapStore.AddFile("tstart/none_such.png")
        blank = BitmapStore.GetBitmap(missing)
        Assert.Equal(1, blank.Width)
        Assert.Equal(1, blank.Height)
        Assert.Equal(0, blank.GetPixel(0, 0).A)
        Assert.Equal(1, BitmapStore.GetBitmap(-1).Width)
        IO.Directory.CreateDirectory(dir)
        Try
            art.Save(dir & "art.png", ImageFormat.Png)
            present = BitmapStore.AddFile("tstart/art.png", False, True)
            Assert.Equal(8, BitmapStore.GetWidth(present, 1))
            Assert.Equal(4, BitmapStore.GetWidth(present, 0))
            Assert.Equal(2, BitmapStore.GetWidth(present, -1))
            ' A reload that may keep the old picture does so when the new file is missing.
            Assert.Equal(present, BitmapStore.ReloadFile(present, "tstart/none_such.png", False, True, True))
            Assert.Equal(8, BitmapStore.GetWidth(present, 1))
        Finally
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

    ' Exec 183 moving one historical unit (no second historical, dat4 -1) leaves a unit whose HQ
    ' has no historical where it stands.
    <Fact>
    Public Sub MovingOneHistoricalUnitLeavesUnitsUnderAnHQWithoutHistorical()
        Dim g As GameClass = SEScenario.MakeWar(10, 10)
        Dim ev As Integer = EventTests.NewEvent(g, "move")
        Dim moved As Integer = SEScenario.AddTroops(g, 0, 1, 1, 0, 10)
        Dim hq As Integer = SEScenario.AddTroops(g, 0, 2, 2, 0, 10)
        Dim other As Integer = SEScenario.AddTroops(g, 0, 3, 3, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(hq).Historical = -1
        g.Data.UnitObj(other).HQ = hq
        EventTests.Exec(g, ev, 183, g.Data.HistoricalUnitObj(g.Data.UnitObj(moved).Historical).ID, 2, 1, -1)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(2, g.Data.UnitObj(moved).X)
        Assert.Equal(1, g.Data.UnitObj(moved).Y)
        Assert.Equal(3, g.Data.UnitObj(other).X)
        Assert.Equal(3, g.Data.UnitObj(other).Y)
    End Sub

    ' Exec 133 hands a unit to another regime: the hex it stands on changes owner, no other.
    <Fact>
    Public Sub AUnitChangingRegimeTakesItsOwnHex()
        Dim g As GameClass = SEScenario.MakeWar(10, 10)
        Dim ev As Integer = EventTests.NewEvent(g, "turncoat")
        Dim u As Integer = SEScenario.AddTroops(g, 0, 3, 4, 0, 10)
        EventTests.Exec(g, ev, 133, u, 1, 0)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(1, g.Data.UnitObj(u).Regime)
        Assert.Equal(1, g.Data.MapObj(0).HexObj(3, 4).Regime)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(1, 0).Regime)
    End Sub

    ' Exec 231 at 50 percent halves the stockpile of the units under the HQ.
    <Fact>
    Public Sub SettingTheStockpileToHalfHalvesIt()
        Dim g As GameClass = SEScenario.MakeWar(10, 10)
        Dim ev As Integer = EventTests.NewEvent(g, "stock")
        Dim hq As Integer = SEScenario.AddTroops(g, 0, 2, 2, 0, 10)
        Dim u As Integer = SEScenario.AddTroops(g, 0, 2, 3, 0, 10)
        g.Data.SFTypeObj(0).StockpileMax = 10
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(u).HQ = hq
        g.Data.UnitObj(u).StockpileCurrent = 80
        EventTests.Exec(g, ev, 231, g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).ID, 50, 0, 0)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(40, g.Data.UnitObj(u).StockpileCurrent)
    End Sub

    ' The officer pool opens with its first listed officer chosen: APPOINT is priced and checked
    ' against the regime's PP with that officer's cost (10 base + 50), so 20 PP cannot pay it.
    <Fact>
    Public Sub OfficerPoolPricesAppointWithTheOfficerItShows()
        Dim g As GameClass = SEScenario.MakeWar(6, 5)
        Dim s As MessagePopUpScreenClass2
        Dim hq As Integer
        hq = SEScenario.AddTroops(g, 0, 2, 2, 0, 5)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.HistoricalUnitObj(0).CommanderName = "Old Guard"
        g.Data.HistoricalUnitObj(0).TempRegime = 0
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(1).CommanderName = "Young Blood"
        g.Data.HistoricalUnitObj(1).Pool = True
        g.Data.HistoricalUnitObj(1).TempRegime = 0
        g.Data.HistoricalUnitObj(1).PP = 50
        g.Data.RuleVar(904) = 10
        g.Data.RegimeObj(0).ResPts = 20
        g.EditObj.OrderUnit = hq
        g.EditObj.PopupValue = 45
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        ' APPOINT: 80 by 65 at 670,480 in the window.
        s.HandleMouseClick(s.WindowX(0) + 710, s.WindowY(0) + 512, 1)
        Assert.Equal("Old Guard", g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).CommanderName)
        Assert.Equal(20, g.Data.RegimeObj(0).ResPts)
    End Sub

    ' A turn message of more than 20 lines opens when the player logs in and starts the turn, and
    ' its Acknowledge begins the turn.
    <Fact>
    Public Sub TurnMessageWithManyLinesOpensAtTheStartOfTheTurn()
        Dim g As GameClass = SEScenario.MakeWar(6, 5)
        Dim w As GameLoopMainWindowClass
        Dim text As String = "News"
        Dim i As Integer
        For i = 1 To 24
            text &= "#Line " & i.ToString
        Next
        g.HandyFunctionsObj.AddMessageForOne(text, 0, -1, 0, "", "")
        w = New GameLoopMainWindowClass(g, True)
        w.EnterTurn()
        ' LOGIN at 400,710, then START TURN at 455,710 (100 by 35).
        w.HandleMouseClick(450, 727, 1)
        w.HandleMouseClick(505, 727, 1)
        ' Acknowledge (455,690) closes the last message and the turn begins.
        w.HandleMouseClick(505, 707, 1)
        Assert.True(g.Data.InTurn)
    End Sub

    ' An HQ without an officer: the officer pool's APPOINT attaches the chosen pool officer to it,
    ' and he stays, out of the pool.
    <Fact>
    Public Sub OfficerPoolAppointsToAnHqWithoutAnOfficer()
        Dim g As GameClass = SEScenario.MakeWar(6, 5)
        Dim s As MessagePopUpScreenClass2
        Dim hq, his As Integer
        hq = SEScenario.AddTroops(g, 0, 2, 2, 0, 5)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(hq).Historical = -1
        g.Data.AddHistoricalUnit()
        his = g.Data.HistoricalUnitCounter
        g.Data.HistoricalUnitObj(his).CommanderName = "Young Blood"
        g.Data.HistoricalUnitObj(his).Pool = True
        g.Data.HistoricalUnitObj(his).TempRegime = 0
        g.Data.RegimeObj(0).ResPts = 20
        g.EditObj.OrderUnit = hq
        g.EditObj.PopupValue = 45
        s = New MessagePopUpScreenClass2(g, g.FormRef)
        s.HandleMouseClick(s.WindowX(0) + 710, s.WindowY(0) + 512, 1)
        Assert.Equal("Young Blood", g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).CommanderName)
        Assert.False(g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).Pool)
    End Sub

    ' The map paints the units of an HQ without an officer (the case the officer pool's APPOINT
    ' above is for).
    <Fact>
    Public Sub MapPaintsTheUnitsOfAnHqWithoutAnOfficer()
        Dim g As GameClass = TurnTests.MakeScenario()
        Dim map As MapPartClass
        Dim u As Integer
        For u = 0 To g.Data.UnitCounter
            If g.Data.UnitObj(u).IsHQ Then g.Data.UnitObj(u).Historical = -1
        Next
        map = New MapPartClass(800, 600, g, False, -2, False)
        map.Paint()
    End Sub

End Class
