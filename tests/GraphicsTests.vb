Public Class GraphicsTests
    Implements IDisposable

    Private g As GameClass = TestGame.MakeGame()

    ' Each test's form (and its bitmaps) is freed when the test ends.
    Public Sub Dispose() Implements IDisposable.Dispose
        g.FormRef.Dispose()
    End Sub

    ''' <summary>
    ''' The default mod's intro, on the pictures shipped beside the program: every step's picture
    ''' opens, the last step hands over to screen 12, and a key or click leaves at once.
    ''' </summary>
    <Fact>
    Public Sub IntroRunsItsPagesOnTheShippedPicturesToScreen12()
        Dim s As CinematicsScreenClass
        Dim sr As ScreenReturnClass
        Dim steps As Integer
        Dim pageSpeed As Reflection.FieldInfo = GetType(CinematicsScreenClass).GetField("pagespeed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        g.EditObj.IntroSoundOn = False
        s = New CinematicsScreenClass(g, g.FormRef)
        Assert.Equal(0, s.HandleKeyPress(65).NewScreen)
        Assert.Equal(12, s.HandleKeyPress(32).NewScreen)
        Assert.Equal(12, s.HandleMouseClick(5, 5, 1).NewScreen)
        ' Each step's time is cut short, so the timer turns a page on every tick.
        Do
            s.Paint()
            pageSpeed.SetValue(s, -1)
            sr = s.HandleTimer()
            steps += 1
        Loop Until sr.NewScreen <> 0 Or steps > 30
        Assert.Equal(12, sr.NewScreen)
        Assert.Equal(21, steps)
    End Sub

    ''' <summary>
    ''' A 5x5 map of one green landscape, one red regime owning hex 2,2 and its unit there (one
    ''' subformation of one troop type) in round 1, the regime's turn.
    ''' </summary>
    Private Function SmallScenario() As Integer
        Dim u As Integer
        Dim sf As Integer
        g.Data = New DataClass(4, 4)
        g.Data.LandscapeTypeObj(0).Red = 30
        g.Data.LandscapeTypeObj(0).Green = 160
        g.Data.LandscapeTypeObj(0).Blue = 40
        g.Data.AddRegime()
        g.Data.RegimeObj(0).Red = 220
        g.Data.RegimeObj(0).Green = 20
        g.Data.RegimeObj(0).Blue = 20
        g.Data.AddSFType()
        g.Data.SFTypeObj(0).PowerPts = 2
        g.Data.AddPeople()
        g.Data.AddHistoricalUnit()
        u = g.Data.AddUnit(2, 2, 0)
        g.Data.UnitObj(u).Regime = 0
        g.Data.UnitObj(u).Historical = 0
        g.Data.UnitObj(u).StartPower = 10
        sf = g.Data.AddSF(u)
        g.Data.SFObj(sf).Type = 0
        g.Data.SFObj(sf).Qty = 5
        g.Data.SFObj(sf).People = 0
        g.Data.MapObj(0).HexObj(2, 2).Regime = 0
        g.Data.Round = 1
        g.Data.Turn = 0
        g.EditObj.MapSelected = 0
        g.CornerX = 0
        g.CornerY = 0
        Return u
    End Function

    <Fact>
    Public Sub MapPartDrawsTheHexInItsLandscapeColourAndTheUnitOverIt()
        Dim part As MapPartClass
        Dim bare As MapPartClass
        Dim b, b0 As Bitmap
        Dim green As Integer
        SmallScenario()
        green = Color.FromArgb(255, 30, 160, 40).ToArgb()
        part = New MapPartClass(300, 300, g, False, 0, False)
        bare = New MapPartClass(300, 300, g, True, 0, False)
        b = part.Paint()
        b0 = bare.Paint()
        ' Hex 0,0 at zoom 0 is the 64x48 tile at 0,0: no art, so the landscape colour; hex 1,0
        ' (odd column) starts at 53, 24.
        Assert.Equal(green, b.GetPixel(32, 24).ToArgb())
        Assert.Equal(green, b.GetPixel(85, 48).ToArgb())
        ' Hex 2,2 starts at 106, 96; its counter covers 119..157, 101..139.
        Assert.Equal(green, b0.GetPixel(138, 120).ToArgb())
        Assert.NotEqual(green, b.GetPixel(138, 120).ToArgb())
        ' The owner's colour runs along the sides towards hexes of another owner.
        Assert.NotEqual(green, b0.GetPixel(138, 97).ToArgb())
    End Sub

    ''' <summary>
    ''' A unit without a historical record (as the editor places one) leaves the map paintable at
    ''' every zoom.
    ''' </summary>
    <Fact>
    Public Sub MapPartPaintsAtEveryZoomWithAUnitWithoutAHistoricalRecord()
        Dim u As Integer
        u = SmallScenario()
        g.Data.UnitObj(u).Historical = -1
        For z As Integer = -1 To 1
            Assert.NotNull(New MapPartClass(300, 300, g, False, z, False).Paint())
        Next
    End Sub

    <Fact>
    Public Sub BigMiniMapDrawsTheMapAndAClickSelectsTheHexUnderIt()
        Dim w As BigMiniMapWindowClass
        Dim wr As WindowReturnClass
        Dim s, offX As Single
        Dim c As Color
        SmallScenario()
        w = New BigMiniMapWindowClass(g)
        w.DoRefresh()
        ' A 5x5 map: 5 columns and 5.5 rows of blocks of side s, centred.
        s = Math.Min(w.OwnBitmap.Width / 5.0F, w.OwnBitmap.Height / 5.5F)
        offX = (w.OwnBitmap.Width - 5 * s) / 2
        Assert.Equal(Color.FromArgb(255, 30, 160, 40).ToArgb(), w.OwnBitmap.GetPixel(CInt(offX + s / 2), CInt(s / 2)).ToArgb())
        ' Hex 2,2 is owned by the red regime: half its colour is mixed in.
        c = w.OwnBitmap.GetPixel(CInt(offX + 2.5 * s), CInt(2.5 * s))
        Assert.Equal(Color.FromArgb(255, 125, 90, 30).ToArgb(), c.ToArgb())
        ' Odd columns sit half a block lower.
        wr = w.HandleMouseClick(CInt(offX + 3.5 * s), CInt(2.1 * s), 1)
        Assert.Equal(3, g.SelectX)
        Assert.Equal(1, g.SelectY)
        Assert.Equal(4, wr.CommandType(0))
        Assert.Equal(39, wr.CommandData(0))
        Assert.Equal(53, wr.CommandData(1))
    End Sub

    <Fact>
    Public Sub PortraitIndexReadsTheFolderAndThePickTakesItsFiles()
        Dim root As String
        Dim dir As String
        Dim pic As SeNewGfxPortraitClass
        Dim pick As Coordinate
        Dim i As Integer
        root = AppDomain.CurrentDomain.BaseDirectory & "graphics/shadow/newgfx/portraits/"
        dir = root & "portraitgroup5/"
        Directory.CreateDirectory(dir)
        Directory.CreateDirectory(root & "portraitgroup6/")
        File.WriteAllText(dir & "base-classic-a.png", "")
        File.WriteAllText(dir & "hair-classic-short.png", "")
        File.WriteAllText(dir & "grayhair-classic-short.png", "")
        File.WriteAllText(dir & "hair-punk-spiky_mintl-5.png", "")
        File.WriteAllText(dir & "notes.png", "")
        File.WriteAllText(dir & "readme.txt", "")
        g.Data.Product = 7
        g.CustomBitmapObj.IndexNewGraphics()
        Assert.Null(g.CustomBitmapObj.GetPortraitObj(6))
        pic = g.CustomBitmapObj.GetPortraitObj(5)
        Assert.Equal(3, pic.fileCounter)
        Assert.Equal(1, pic.CountFileType(0))
        Assert.Equal(2, pic.CountFileType(6000))
        For i = 1 To 20
            ' The hair of the classic collection, with its gray partner.
            pick = pic.GetRandomPortraitFile(6000, "classic")
            Assert.Equal("shadow/newgfx/portraits/portraitgroup5/hair-classic-short.png", pic.fileName(pick.x))
            Assert.Equal("shadow/newgfx/portraits/portraitgroup5/grayhair-classic-short.png", pic.fileName(pick.y))
            ' At tech level 2 the punk hair (from level 5) is never picked.
            pick = pic.GetRandomPortraitFile(6000, "punk", "", 0, 0, 2)
            Assert.Equal("hair-classic-short.png", Path.GetFileName(pic.fileName(pick.x)))
        Next
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' True when both bitmaps hold the same pixels.
    ''' </summary>
    Private Function SamePicture(ByVal a As Bitmap, ByVal b As Bitmap) As Boolean
        Dim x, y As Integer
        For x = 0 To a.Width - 1
            For y = 0 To a.Height - 1
                If a.GetPixel(x, y).ToArgb() <> b.GetPixel(x, y).ToArgb() Then Return False
            Next
        Next
        Return True
    End Function

    <Fact>
    Public Sub ScrolledMapPartShowsWhatAFreshPaintShows()
        Dim part, fresh As MapPartClass
        SmallScenario()
        g.Data.MapObj(0).HexObj(0, 0).Regime = 0
        part = New MapPartClass(200, 160, g, False, 0, False)
        fresh = New MapPartClass(200, 160, g, False, 0, False)
        part.Paint()
        g.CornerX = 1
        part.ShiftLeft()
        Assert.True(SamePicture(fresh.Paint(), part.OwnBitmap))
        g.CornerY = 1
        part.ShiftUp()
        Assert.True(SamePicture(fresh.Paint(), part.OwnBitmap))
        g.CornerX = 0
        part.ShiftRight()
        g.CornerY = 0
        part.ShiftDown()
        Assert.True(SamePicture(fresh.Paint(), part.OwnBitmap))
    End Sub

    <Fact>
    Public Sub MapPartClickFindsTheHexUnderThePointAlsoAcrossAWrappingEdge()
        Dim part As MapPartClass
        Dim c As Coordinate
        SmallScenario()
        part = New MapPartClass(300, 300, g, False, 0, False)
        ' Hex 1,0 (odd column) covers 53..117 x 24..72; its slanted left corners leave 54,26 to
        ' hex 0,0.
        c = part.ClickMap(85, 48)
        Assert.True(c.onmap)
        Assert.Equal(1, c.x)
        Assert.Equal(0, c.y)
        c = part.ClickMap(54, 26)
        Assert.Equal(0, c.x)
        Assert.Equal(0, c.y)
        ' Left of the map there is no hex, unless the map wraps.
        g.CornerX = -1
        Assert.False(part.ClickMap(20, 100).onmap)
        g.Data.MapObj(0).MapLoop = True
        c = part.ClickMap(20, 100)
        Assert.True(c.onmap)
        Assert.Equal(4, c.x)
    End Sub

    <Fact>
    Public Sub FigurinePreviewTakesTheRowOfItsPoseArtAndClothing()
        Dim bmp As New Bitmap(420, 240)
        Dim gr As Graphics
        Dim boxes As SimpleList
        Dim gfx As Integer
        SmallScenario()
        g.Data.Product = 6
        ' The figurine sheet list is in slot 1 (rule 728): code, event picture + 1, x, y, w, h,
        ' art code, pose, clothing.
        g.Data.AddStringList()
        g.Data.AddStringList()
        gfx = 1
        For i As Integer = 0 To 8
            g.Data.StringListObj(gfx).AddCol(i - 1, "c" & i.ToString)
        Next
        g.Data.StringListObj(gfx).AddRowWithData("5", "1", "0", "0", "40", "60", "1", "1", "1")
        g.Data.StringListObj(gfx).AddRowWithData("6", "1", "0", "0", "50", "70", "1", "1", "2")
        g.Data.RuleVar(728) = gfx
        g.Data.AddEventPic("figures.png")
        ' One figurine: code 5, left edge 100, bottom 200, zoom 100%, not mirrored.
        g.Data.SFTypeObj(0).FigurinesList.Add(5, 1, 100, 200, 100, 0, 0, False)
        gr = Graphics.FromImage(bmp)
        boxes = g.CustomBitmapObj.DrawDynamicGfx(gr, bmp, 0, 0, -1, -1, 0, 1, 0, 0, 0, 0, 0, -1, False, 1, False)
        Assert.Equal(0, boxes.Counter)
        Assert.Equal(New Integer() {100, 140, 40, 60}, New Integer() {boxes.Data1(0), boxes.Data2(0), boxes.Data3(0), boxes.Data4(0)})
        ' Winter uniform: the row of the same pose and art code with clothing 2.
        boxes = g.CustomBitmapObj.DrawDynamicGfx(gr, bmp, 0, 0, -1, -1, 0, 1, 0, 0, 5, 0, 0, -1, False, 1, False)
        Assert.Equal(New Integer() {100, 130, 50, 70}, New Integer() {boxes.Data1(0), boxes.Data2(0), boxes.Data3(0), boxes.Data4(0)})
        ' At half size the scene is drawn at 210x120 and the box with it; the selected one is framed.
        bmp = New Bitmap(420, 240)
        gr = Graphics.FromImage(bmp)
        boxes = g.CustomBitmapObj.DrawDynamicGfx(gr, bmp, 0, 0, 210, 120, 0, 1, 0, 0, 0, 0, 0, 0, False, 1, False)
        Assert.Equal(New Integer() {50, 70, 20, 30}, New Integer() {boxes.Data1(0), boxes.Data2(0), boxes.Data3(0), boxes.Data4(0)})
        Assert.NotEqual(0, bmp.GetPixel(49, 80).A)
    End Sub

    <Fact>
    Public Sub StoryCinematicsTurnsItsPagesInOrderAndEndsInThePlayScreen()
        Dim s As DynamicCinematicsScreenClass
        Dim sr As ScreenReturnClass
        Dim list As Integer
        Dim dir As String
        Dim pic As Bitmap
        SmallScenario()
        dir = g.AppPath & "graphics/"
        Directory.CreateDirectory(dir)
        pic = New Bitmap(64, 40)
        pic.Save(dir & "tgfx_p1.png", Imaging.ImageFormat.Png)
        pic.Save(dir & "tgfx_p3.png", Imaging.ImageFormat.Png)
        ' The story list (rule 971): page, mode, picture, 1 for the page's background.
        g.Data.AddStringList()
        list = g.Data.StringListCounter
        For i As Integer = 0 To 10
            g.Data.StringListObj(list).AddCol(i - 1, "c" & i.ToString)
        Next
        g.Data.StringListObj(list).AddRowWithData("3", "0", "tgfx_p3.png", "1", "", "", "", "", "", "", "")
        g.Data.StringListObj(list).AddRowWithData("1", "0", "tgfx_p1.png", "1", "", "", "", "", "", "", "")
        g.Data.RuleVar(971) = g.Data.StringListObj(list).ID
        g.EditObj.TestEarlyCinematics = 0
        Try
            s = New DynamicCinematicsScreenClass(g, g.FormRef)
            sr = s.HandleMouseClick(10, 10, 1)
            Assert.Equal(0, sr.NewScreen)
            Assert.True(sr.flag)
            ' A right click does not turn the page; the next left click ends the story.
            Assert.False(s.HandleMouseClick(10, 10, 2).flag)
            sr = s.HandleMouseClick(10, 10, 1)
            Assert.Equal(11, sr.NewScreen)
        Finally
            File.Delete(dir & "tgfx_p1.png")
            File.Delete(dir & "tgfx_p3.png")
        End Try
    End Sub

    <Fact>
    Public Sub StoryCinematicsPaintsThePagesPictureOverlayAndTextAndAClickPaintsTheNextPage()
        Dim s As DynamicCinematicsScreenClass
        Dim sr As ScreenReturnClass
        Dim shown As Bitmap
        Dim list, offX, offY As Integer
        Dim dir As String
        Dim pic As Bitmap
        SmallScenario()
        dir = g.AppPath & "graphics/"
        Directory.CreateDirectory(dir)
        pic = New Bitmap(64, 36)
        Graphics.FromImage(pic).Clear(Color.FromArgb(255, 200, 0, 0))
        pic.Save(dir & "tgfx_red.png", Imaging.ImageFormat.Png)
        Graphics.FromImage(pic).Clear(Color.FromArgb(255, 0, 0, 200))
        pic.Save(dir & "tgfx_blue.png", Imaging.ImageFormat.Png)
        Graphics.FromImage(pic).Clear(Color.FromArgb(255, 0, 200, 0))
        pic.Save(dir & "tgfx_green.png", Imaging.ImageFormat.Png)
        ' Page 1: red background, a green picture box (kind 2) and a text box (kind 7, title and
        ' text) as Helper_AddCinematic writes them; page 2: a blue background only.
        g.Data.AddStringList()
        list = g.Data.StringListCounter
        For i As Integer = 0 To 10
            g.Data.StringListObj(list).AddCol(i - 1, "c" & i.ToString)
        Next
        g.Data.StringListObj(list).AddRowWithData("1", "", "tgfx_red.png", "1", "0", "0", "1920", "1080", "", "0", "0")
        g.Data.StringListObj(list).AddRowWithData("1", "", "tgfx_green.png", "2", "100", "100", "200", "50", "", "0", "0")
        g.Data.StringListObj(list).AddRowWithData("1", "", "", "7", "100", "300", "600", "120", "Leader News", "The fleet has returned.", "0")
        g.Data.StringListObj(list).AddRowWithData("2", "", "tgfx_blue.png", "1", "0", "0", "1920", "1080", "", "0", "0")
        g.Data.RuleVar(971) = g.Data.StringListObj(list).ID
        offX = CInt((g.ScreenWidth - 1024) / 2)
        offY = CInt((g.ScreenHeight - 768) / 2)
        Try
            s = New DynamicCinematicsScreenClass(g, g.FormRef)
            shown = s.Paint()
            Assert.Equal(Color.FromArgb(255, 200, 0, 0).ToArgb(), shown.GetPixel(offX + 900, offY + 50).ToArgb())
            Assert.Equal(Color.FromArgb(255, 0, 200, 0).ToArgb(), shown.GetPixel(offX + 200, offY + 125).ToArgb())
            Assert.True(LightPixels(shown, New Rectangle(offX + 100, offY + 300, 600, 120)) > 50)
            sr = s.HandleMouseClick(10, 10, 1)
            Assert.True(sr.flag)
            Assert.Equal(0, sr.NewScreen)
            shown = s.Paint()
            Assert.Equal(Color.FromArgb(255, 0, 0, 200).ToArgb(), shown.GetPixel(offX + 200, offY + 125).ToArgb())
            Assert.Equal(0, LightPixels(shown, New Rectangle(offX + 100, offY + 300, 600, 120)))
        Finally
            File.Delete(dir & "tgfx_red.png")
            File.Delete(dir & "tgfx_blue.png")
            File.Delete(dir & "tgfx_green.png")
        End Try
    End Sub

    ' A unit whose people take regime 1's colours (RegCol) is drawn on regime 1's counter
    ' background at every counter size, although its owner's sheets were never built.
    <Fact>
    Public Sub CounterOfAUnitWhosePeopleLendAnotherRegimesColourHasThatRegimesBackground()
        Dim u As Integer = SmallScenario()
        Dim b As Bitmap
        g.Data.AddRegime()
        g.Data.RegimeObj(1).Blue = 200
        g.Data.PeopleObj(0).RegCol = 1
        b = g.CustomBitmapObj.DrawUnitSmall(u)
        Assert.Equal(Color.FromArgb(255, 0, 0, 200).ToArgb(), b.GetPixel(9, 9).ToArgb())
        b = g.CustomBitmapObj.DrawUnit(u)
        Assert.Equal(Color.FromArgb(255, 0, 0, 200).ToArgb(), b.GetPixel(19, 19).ToArgb())
        b = g.CustomBitmapObj.DrawUnitBig(u)
        Assert.Equal(Color.FromArgb(255, 0, 0, 200).ToArgb(), b.GetPixel(38, 38).ToArgb())
    End Sub

    Private Function LightPixels(ByVal b As Bitmap, ByVal r As Rectangle) As Integer
        Dim n As Integer
        For x As Integer = r.X To r.Right - 1
            For y As Integer = r.Y To r.Bottom - 1
                If b.GetPixel(x, y).R > 150 And b.GetPixel(x, y).G > 150 Then n += 1
            Next
        Next
        Return n
    End Function

End Class
