''' <summary>
''' Window for arranging the figurines of one subformation type on a 420x240 preview. It draws that
''' preview over a chosen landscape with a chosen art code, clothing mode and winter percentage,
''' lists the type's figurines, and shows thumbnails of other graphics for the selected one. DoStuff
''' rebuilds the whole window after every change by removing old sub-parts, clearing the bitmap and
''' calling DoCore, DoTab1 and doThumbnails in turn, so each handler edits state and then calls
''' DoStuff. Figurine data lives in game.Data.SFTypeObj(sfTypeNr).FigurinesList and is edited in
''' place: Id is the graphic, Data1/Data2 the raw position, Data3 the zoom percent and Data4 the
''' mirror flag. figurineNr and figurineNrList hold the selection that all handlers share, and
''' movingFigurine with movingStartX/Y carries a drag from a click, through mouse moves, to mouse
''' up.
''' </summary>
Public Class SimpleDynamicGfxWindow
    Inherits WindowClass

    Private TData As DataClass

    ''' <summary>
    ''' Sub-part ids returned by AddSubPart; a part not yet created has id 0, which is why DoStuff
    ''' and DoTab1 only remove ids greater than zero before adding new ones.
    ''' </summary>
    Private but1id As Integer
    Private but2id As Integer
    Private addId As Integer
    Private delId As Integer
    Private copyId As Integer
    Private upId As Integer
    Private downId As Integer
    Private zoomId As Integer
    Private flag1id As Integer
    Private flag2id As Integer
    Private flag3id As Integer
    Private flag4id As Integer
    Private artCodeButId As Integer
    Private artDown As Integer
    Private artUp As Integer
    Private landDown As Integer
    Private landUp As Integer
    Private figureDown As Integer
    Private figureUp As Integer
    Private figureDel As Integer
    Private figureCopy As Integer
    Private figureZoom As Integer
    Private figureMirror As Integer
    Private clothingDown As Integer
    Private clothingUp As Integer
    Private prepDown As Integer
    Private prepUp As Integer
    Private flagBounding As Integer
    Private flagMirror As Integer
    Private rerollId As Integer

    ''' <summary>
    ''' Id of the figurine list box; DoTab1 removes and re-adds it on every rebuild, and
    ''' HandleMouseClick matches it to pass clicks into OpListObj.
    ''' </summary>
    Private OpListId As Integer
    Private OpListObj As ListClass

    Private Op2ListId As Integer
    Private Op2ListObj As ListClass

    'Program Variables
    Private artCode As Integer = 1 ' 1=first art code to be shown
    ''' <summary>
    ''' Kept within 1 to 4 by the clothing buttons; DoCore turns it into the trans, p, p2 and p3
    ''' values, and doThumbnails filters table rows on it through column 8.
    ''' </summary>
    Private clothingMode As Integer = 1 '1=summer uniform
    ''' <summary>
    ''' Passed as trans to DrawDynamicGfx; the buttons step it by 10 within 0 to 130, and clothing
    ''' mode 4 replaces it with 150 for drawing only, leaving this field unchanged.
    ''' </summary>
    Private winterPrep As Integer = 30 '10=light snow, 30 = full snow
    ''' <summary>
    ''' 0 means no background; 1 to 4 select bmp(landscape - 1), so only slots 0 to 3 are read for
    ''' landscapes.
    ''' </summary>
    Private landscape As Integer = 1 '1=standard, 2=mud, 3=snow, 4=urban
    Private landscapeFront As Boolean = True
    ''' <summary>
    ''' Toggled by the bounding-box flag button and passed unchanged to DrawDynamicGfx.
    ''' </summary>
    Private bounding As Boolean
    ''' <summary>
    ''' Window-wide mirror toggle; hit testing combines it with each figurine's own Data4 flag, so
    ''' the sampled pixel is flipped when exactly one of the two is set.
    ''' </summary>
    Private mirroring As Boolean
    ''' <summary>
    ''' Random seed passed to DrawDynamicGfx; the Re-roll button draws a new one, so the preview can
    ''' change while no figurine data changes.
    ''' </summary>
    Private rerollRandy As Integer
    ''' <summary>
    ''' Index into game.Data.SFTypeObj of the type being edited, taken from EditObj.TempSFType in
    ''' the constructor.
    ''' </summary>
    Private sfTypeNr As Integer = -1
    ''' <summary>
    ''' Holds at most one entry, the selected figurine index, and is rebuilt whenever the selection
    ''' changes; DoTab1 uses FindNr on it to mark the highlighted list row.
    ''' </summary>
    Private figurineNrList As SimpleList
    ''' <summary>
    ''' Index of the selected figurine in the type's FigurinesList, or -1 for none; the detail
    ''' buttons, thumbnails, dragging and wheel zoom all act on this index.
    ''' </summary>
    Private figurineNr As Integer = -1
    ''' <summary>
    ''' Index of the StringListObj table that holds the dynamic graphics rows; its columns 0 to 8
    ''' and 10 are read all through this class.
    ''' </summary>
    Private slot As Integer
    ''' <summary>
    ''' True from a left click that picks a figurine until mouse up; HandleMouseMove only moves
    ''' figurines while it is set.
    ''' </summary>
    Private movingFigurine As Boolean = False
    Private movingStartX As Integer = 0
    Private movingStartY As Integer = 0
    ''' <summary>
    ''' Per-figurine boxes returned by DrawDynamicGfx in preview coordinates; HandleMouseClick reads
    ''' Data1 to Data4 of entry a as the x, y, width and height of figurine a.
    ''' </summary>
    Private imgRectList As SimpleList = New SimpleList()

    ''' <summary>
    ''' Ten bitmap slots owned by this window; the constructor fills slots 0 to 3, and
    ''' unloadAnyStuff disposes whatever is present.
    ''' </summary>
    Private bmp(9) As Bitmap
    Private bmpLink(9) As String
    ''' <summary>
    ''' Loads the file at s into bmp(slot) by copying it into a new premultiplied 32-bit ARGB
    ''' bitmap, optionally rotated by rotate degrees about its centre. slot must be 0 to 9, and any
    ''' bitmap already in the slot is disposed first, so repeated loads into one slot do not pile
    ''' up.
    ''' </summary>
    Public Sub loadSpecificBmp(ByVal s As String, slot As Integer, rotate As Integer)

        'slot is the slot between 0 and 9 for each graphic

        If IsNothing(bmp(slot)) = False Then
            bmp(slot).Dispose()
            bmp(slot) = Nothing
        End If

        ' The stream stays open until after the copy below, because an Image created from a stream
        ' needs that stream for as long as the image is used; copying into tempbmp is what lets
        ' both be closed.
        Dim fs As New IO.FileStream(s, IO.FileMode.Open, IO.FileAccess.Read)
        Dim Img As Bitmap = Image.FromStream(fs)
        ' The copy has the source's width and height, so parts of a rotated image that turn
        ' outside that area are cut off.
        Dim tempbmp As Bitmap = New Bitmap(Img.Width, Img.Height, Imaging.PixelFormat.Format32bppPArgb)
        Dim g As Graphics = Graphics.FromImage(tempbmp)
        ' Only positive angles rotate; zero or negative values draw the image unchanged.
        If rotate > 0 Then
            ' Moves the centre to the origin, rotates, then moves it back, so the pivot is the
            ' image centre; for example a 100x60 image is shifted by (-50,-30), rotated, then
            ' shifted by (50,30). The last offset is half the size difference, which is zero here
            ' because both bitmaps are the same size.
            g.TranslateTransform(CSng(-1 * Img.Width / 2), CSng(-1 * Img.Height / 2))
            g.RotateTransform(CSng(rotate), Drawing2D.MatrixOrder.Append)
            g.TranslateTransform(CSng(Img.Width / 2), CSng(Img.Height / 2), Drawing2D.MatrixOrder.Append)
            g.TranslateTransform(CSng((tempbmp.Width - Img.Width) / 2), CSng((tempbmp.Height - Img.Height) / 2), Drawing2D.MatrixOrder.Append)
            g.DrawImage(Img, New Rectangle(0, 0, Img.Width, Img.Height))
        Else
            g.DrawImage(Img, New Rectangle(0, 0, Img.Width, Img.Height))
        End If

        g.Dispose()
        g = Nothing
        tempbmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy) '<<<this updates the fuzzy/pixelated images

        fs.Close()
        fs.Dispose()
        fs = Nothing
        Img.Dispose()
        Img = Nothing

        bmp(slot) = tempbmp

    End Sub

    ''' <summary>
    ''' Disposes each filled slot of bmp and sets it to Nothing, so a second call finds every slot
    ''' empty and does nothing.
    ''' </summary>
    Public Sub unloadAnyStuff()
        'unloads any bmp in the edithelper
        Dim a As Integer
        For a = 0 To 9
            If IsNothing(bmp(a)) = False Then
                bmp(a).Dispose()
                bmp(a) = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets up a fixed 1280x768 window for the type named by EditObj.TempSFType. It loads the four
    ''' landscape helpers into slots 0 to 3 before the first DoStuff, because DoCore reads
    ''' bmp(landscape - 1) straight away.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1280, 768, 9, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        sfTypeNr = game.EditObj.TempSFType

        ' Selects which StringListObj table serves as the graphics table for every lookup below.
        slot = CInt(tGame.Data.RuleVar(728))

        figurineNrList = New SimpleList

        figurineNr = -1
        landscape = 1

        ' Random.Next excludes the upper bound, so the seed lies between 1000 and 75999.
        rerollRandy = DrawMod.RandyNumber.Next(1000, 76000)

        tGame.Data.CheckDynamicGfxCache() 'this is to check and make sure the per-army gradient light levels are persisting

        'edithelper landscapes
        loadSpecificBmp(game.AppPath & "graphics/east/landscapesPridania/editorhelper1.png", 0, 0)
        loadSpecificBmp(game.AppPath & "graphics/east/landscapesPridania/editorhelper2.png", 1, 0)
        loadSpecificBmp(game.AppPath & "graphics/east/landscapesPridania/editorhelper3.png", 2, 0)
        loadSpecificBmp(game.AppPath & "graphics/east/landscapesPridania/editorhelper4.png", 3, 0)

        ' Builds the first layout; every later change goes through DoStuff again.
        DoStuff()

    End Sub

    ''' <summary>
    ''' Frees the landscape bitmaps after the base window is disposed.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        unloadAnyStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        'let's do a normal DoStuff
        DoStuff()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole window. It removes the old sub-parts, clears the bitmap and draws the
    ''' frame, then draws the preview (DoCore), the figurine list (DoTab1), the thumbnails
    ''' (doThumbnails), the Exit button and the top bar of selectors.
    ''' </summary>
    Public Sub DoStuff()

        ' Clears the mouse-over areas so doThumbnails can register fresh ones for the current
        ' selection.
        ClearMouse()
        If but1id > 0 Then RemoveSubPart(but1id)
        If but2id > 0 Then RemoveSubPart(but2id)

        If artCodeButId > 0 Then RemoveSubPart(artCodeButId)
        If artDown > 0 Then RemoveSubPart(artDown)
        If artUp > 0 Then RemoveSubPart(artUp)
        If prepDown > 0 Then RemoveSubPart(prepDown)
        If prepUp > 0 Then RemoveSubPart(prepUp)
        If landDown > 0 Then RemoveSubPart(landDown)
        If landUp > 0 Then RemoveSubPart(landUp)
        If clothingDown > 0 Then RemoveSubPart(clothingDown)
        If clothingUp > 0 Then RemoveSubPart(clothingUp)
        If flagBounding > 0 Then RemoveSubPart(flagBounding)
        If flagMirror > 0 Then RemoveSubPart(flagMirror)
        If rerollId > 0 Then RemoveSubPart(rerollId)

        NewBackGroundAndClearAll(1280, 768)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, 1290, 778)
        ' The background copy is taken after the frame but before any content, so it holds only
        ' the frame.
        BackBitmap = CType(OwnBitmap.Clone, Bitmap)

        ' All three drawing routines paint into the same g and add their own sub-parts; DoTab1
        ' also removes its own old parts, which DoStuff does not list.
        DoCore(g)

        DoTab1(g)

        doThumbnails(g)

        but1id = AddSubPart(New TextButtonPartClass("Exit", 80, "", OwnBitmap, 10, 10, False, False), 10, 10, 80, 35)

        'left side box
        Dim s As String = "???"
        ' Maps the art code to a display name; codes outside 1 to 9 and 21 to 26 show as ???, and
        ' the number is appended either way, so 22 gives Sov Regular (22).
        Dim n As Integer = artCode
        If n = 1 Then s = "Wehrmacht"
        If n = 2 Then s = "SS (late)"
        If n = 3 Then s = "Luftwaffe"
        If n = 4 Then s = "Fallschirm"
        If n = 5 Then s = "Hungarian"
        If n = 6 Then s = "Rumanian"
        If n = 7 Then s = "Finish"
        If n = 8 Then s = "Italian"
        If n = 9 Then s = "Volkssturm"
        If n = 21 Then s = "Sov Conscript"
        If n = 22 Then s = "Sov Regular"
        If n = 23 Then s = "Sov Elite"
        If n = 24 Then s = "Sov NKVD"
        If n = 25 Then s = "Sov Marines"
        If n = 26 Then s = "Sov Partisans"
        s = s & " (" & n.ToString & ")"

        ' q is the running x position along the top bar, and each group is a 160-wide label
        ' followed by its buttons. Traced: the art label is at 130 with buttons at 300, 335 and
        ' 420; clothing at 485 with buttons at 655 and 690; winter at 755 with 925 and 960;
        ' landscape at 1025 with 1195 and 1230.
        Dim q As Integer = 130
        DrawMod.DrawBlock(g, q, 10, 160, 28, 0, 0, 0, 128)
        DrawMod.DrawRectangle(g, q, 10, 160, 28, 80, 170, 200, 128, 1)
        DrawMod.DrawTextColouredBradatroCenter(g, s, game.BradatroFont4, q + 80, 16, Color.White)
        q += 170
        artDown = AddSubPart(New TextButtonPartClass("<", 30, "", OwnBitmap, q, 10, False, False), q, 10, 30, 35)
        q += 35
        artCodeButId = AddSubPart(New TextButtonPartClass("ArtCode", 80, "Change the Artcode currently being displayed. Remember the Artcode used in game depends on the People in the Subformation and their Artcode. Changing Artcodes here is only for testing purposes to see if things work with all ArtCodes. See documentation for all the Artcode ID's.", OwnBitmap, q, 10, False, False), q, 10, 80, 35)
        q += 85
        artUp = AddSubPart(New TextButtonPartClass(">", 30, "", OwnBitmap, q, 10, False, False), q, 10, 30, 35)
        q += 35

        s = "???"
        n = clothingMode
        If n = 1 Then s = "Summer"
        If n = 2 Then s = "Cold"
        If n = 3 Then s = "Snow"
        If n = 4 Then s = "Snow Full Camo"
        ' 30-pixel gap between groups.
        q += 30
        s = s & " (" & n.ToString & ")"
        DrawMod.DrawBlock(g, q, 10, 160, 28, 0, 0, 0, 128)
        DrawMod.DrawRectangle(g, q, 10, 160, 28, 80, 170, 200, 128, 1)
        DrawMod.DrawTextColouredBradatroCenter(g, s, game.BradatroFont4, q + 80, 16, Color.White)
        q += 170
        clothingDown = AddSubPart(New TextButtonPartClass("<", 30, "", OwnBitmap, q, 10, False, False), q, 10, 30, 35)
        q += 35
        clothingUp = AddSubPart(New TextButtonPartClass(">", 30, "", OwnBitmap, q, 10, False, False), q, 10, 30, 35)
        q += 35

        q += 30
        s = "Winter Prep " & winterPrep.ToString & "%"
        DrawMod.DrawBlock(g, q, 10, 160, 28, 0, 0, 0, 128)
        DrawMod.DrawRectangle(g, q, 10, 160, 28, 80, 170, 200, 128, 1)
        DrawMod.DrawTextColouredBradatroCenter(g, s, game.BradatroFont4, q + 80, 16, Color.White)
        q += 170
        prepDown = AddSubPart(New TextButtonPartClass("<", 30, "", OwnBitmap, q, 10, False, False), q, 10, 30, 35)
        q += 35
        prepUp = AddSubPart(New TextButtonPartClass(">", 30, "", OwnBitmap, q, 10, False, False), q, 10, 30, 35)
        q += 35

        ' Unlike the other labels, the landscape label does not append the number.
        s = "???"
        n = landscape
        If n = 0 Then s = "None"
        If n = 1 Then s = "Regular"
        If n = 2 Then s = "Mud"
        If n = 3 Then s = "Snow"
        If n = 4 Then s = "Urban"
        q += 30
        DrawMod.DrawBlock(g, q, 10, 160, 28, 0, 0, 0, 128)
        DrawMod.DrawRectangle(g, q, 10, 160, 28, 80, 170, 200, 128, 1)
        DrawMod.DrawTextColouredBradatroCenter(g, s, game.BradatroFont4, q + 80, 16, Color.White)
        q += 170
        landDown = AddSubPart(New TextButtonPartClass("<", 30, "", OwnBitmap, q, 10, False, False), q, 10, 30, 35)
        q += 35
        landUp = AddSubPart(New TextButtonPartClass(">", 30, "", OwnBitmap, q, 10, False, False), q, 10, 30, 35)
        q += 35
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Renders the 420x240 preview off-screen into bmp2, copies it to the window at (20,70), then
    ''' adds the bounding, mirror and Re-roll controls to its right. The landscape helper image
    ''' holds three 240-pixel bands: the bands at y 0 and 240 are drawn before the figurines and the
    ''' band at y 480 after them, so it lies over them.
    ''' </summary>
    Public Sub DoCore(ByRef g As Graphics)

        'sets corebox
        DrawMod.DrawBlock(g, 10, 60, 630, 280, 0, 0, 0, 100)
        DrawMod.DrawBlock(g, 20, 70, 420, 240, 150, 150, 150, 255)

        Dim gr2 As Graphics
        Dim bmp2 As Bitmap
        Dim r As Rectangle
        Dim trans As Integer
        Dim p As Integer
        Dim p2 As Integer
        Dim p3 As Integer

        Dim x As Integer = 20
        Dim y As Integer = 70

        ' Preview canvas the size of one landscape band; its resolution matches the screen DPI, as
        ' the loaded bitmaps do.
        bmp2 = New Bitmap(420, 240, Imaging.PixelFormat.Format32bppPArgb)
        bmp2.SetResolution(DrawMod.DPIx, DrawMod.DPIy) '<<<this updates the fuzzy/pixelated images
        gr2 = Graphics.FromImage(bmp2)

        ' Modes 1 to 3 keep trans at winterPrep and only set the bar values p, p2 and p3; mode 4
        ' forces trans to 150 whatever the winter setting. A mode outside 1 to 4 leaves all three
        ' bars at 0, as summer does.
        trans = winterPrep '0=none, 100=full

        'This is the logic to set clothing of the 3 main clothing bars.
        If Me.clothingMode = 1 Then '1=summer uniform
            p = 0
            p2 = 0
            p3 = 0
        ElseIf Me.clothingMode = 2 Then '2=winter uniform
            p = 5
            p2 = 0
            p3 = 0
        ElseIf Me.clothingMode = 3 Then '3=camo top
            p = 5
            p2 = 5
            p3 = 10
        ElseIf Me.clothingMode = 4 Then '4-camo top and bottom
            trans = 150
            p = 5
            p2 = 5
            p3 = 10
        End If

        ' With landscape 0 all three bands are skipped, so the grey block drawn on g shows through
        ' the transparent canvas.
        If landscape > 0 Then
            r = New Rectangle(0, 0, 420, 240)
            ' The source rectangle comes first and the destination second: the top band is copied
            ' in place, then the band at y 240 is drawn over it in the same area.
            DrawMod.DrawSimplePart2(gr2, bmp(landscape - 1), r, New Rectangle(0, 0, 420, 240))
            DrawMod.DrawSimplePart2(gr2, bmp(landscape - 1), New Rectangle(0, 240, 420, 240), r)
        End If

        ' Returns one box per figurine; the boxes are kept in imgRectList for click hit testing
        ' until the next redraw.
        imgRectList = game.CustomBitmapObj.DrawDynamicGfx(gr2, bmp2, 0, 0, -1, -1, sfTypeNr, artCode, 0, trans, p, p2, p3, Me.figurineNr, Me.mirroring, Me.rerollRandy, bounding)

        If landscape > 0 Then
            ' r is still the 0,0,420,240 target set above, which always happened because this
            ' branch has the same landscape > 0 condition.
            DrawMod.DrawSimplePart2(gr2, bmp(landscape - 1), New Rectangle(0, 480, 420, 240), r)
        End If

        DrawMod.DrawSimple(g, bmp2, x, y)
        gr2.Dispose()
        gr2 = Nothing
        bmp2.Dispose()
        bmp2 = Nothing
        ' The controls sit 10 pixels right of the preview's 420-pixel width.
        x += 430

        'bounding
        If bounding = True Then
            flagBounding = AddSubPart(New ButtonPartClass(game.BUTTONFLAGGED), x, y, 32, 16)
        Else
            flagBounding = AddSubPart(New ButtonPartClass(game.BUTTONUNFLAGGED), x, y, 32, 16)
        End If
        DrawMod.DrawTextColouredBradatro(g, "Show bounding boxes", game.BradatroFont4, x + 40, y - 3, Color.White)
        y += 24

        'mirroring
        If mirroring = True Then
            flagMirror = AddSubPart(New ButtonPartClass(game.BUTTONFLAGGED), x, y, 32, 16)
        Else
            flagMirror = AddSubPart(New ButtonPartClass(game.BUTTONUNFLAGGED), x, y, 32, 16)
        End If

        DrawMod.DrawTextColouredBradatro(g, "Show mirrored", game.BradatroFont4, x + 40, y - 3, Color.White)
        y += 32
        'reroll
        rerollId = AddSubPart(New TextButtonPartClass("Re-roll", 100, "", OwnBitmap, x, y, False, False), x, y, 100, 35)

    End Sub

    ''' <summary>
    ''' Draws the lower-left panel: a list of every figurine of the type and, when one is selected,
    ''' buttons and readouts for it. Like DoStuff it first removes its own old sub-parts, because
    ''' the set of parts it adds depends on whether a figurine is selected.
    ''' </summary>
    Public Sub DoTab1(ByRef g As Graphics)

        If Me.OpListId > 0 Then Me.RemoveSubPart(OpListId)
        If Me.addId > 0 Then Me.RemoveSubPart(Me.addId)
        If Me.copyId > 0 Then Me.RemoveSubPart(Me.copyId)
        If Me.figureDown > 0 Then Me.RemoveSubPart(Me.figureDown)
        If Me.figureUp > 0 Then Me.RemoveSubPart(Me.figureUp)
        If Me.figureCopy > 0 Then Me.RemoveSubPart(Me.figureCopy)
        If Me.figureDel > 0 Then Me.RemoveSubPart(Me.figureDel)
        If Me.figureZoom > 0 Then Me.RemoveSubPart(Me.figureZoom)
        If Me.figureMirror > 0 Then Me.RemoveSubPart(Me.figureMirror)

        ' figurine list box and its buttons
        DrawMod.DrawBlock(g, 10, 360, 630, 400, 0, 0, 0, 100)

        'the figure List   
        Me.OpListObj = New ListClass
        Dim a As Integer
        Dim p As Integer
        Dim q As String
        Dim i2 As String
        Dim f As Integer
        ' Counter is the last index, so an empty list (-1) adds no rows. Ids below 500100 are
        ' graphic ids mapped to a table row through dynamicGfxId, and column 10 of that row is
        ' shown as the name; higher ids are listed as the sideways illustration.
        For a = 0 To game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Counter
            p = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(a)
            If p < 500100 Then
                f = game.Data.dynamicGfxId(p)
                q = ""
                ' A non-empty q marks the row that matches the selection held in figurineNrList.
                If Me.figurineNrList.FindNr(a, -1, -1, -1, -1, -1) > -1 Then q = "1"
                i2 = game.Data.StringListObj(slot).Data(f, 10)
                ' Each list item's value is the figurine index a, which is what a click on the
                ' list returns.
                Me.OpListObj.add("[#" & a.ToString & "] " & i2, a, , , , q)
            Else 'sideways sprite
                i2 = "Sideways Illustration"
                q = ""
                If Me.figurineNrList.FindNr(a, -1, -1, -1, -1, -1) > -1 Then q = "1"
                Me.OpListObj.add("[#" & a.ToString & "] " & i2, a, , , , q)
            End If
        Next
        Me.OpListId = Me.AddSubPart( _
                      New ListSubPartClass(OpListObj, 13, 300, -1, Me.game, True, "Figurines List", False, True, 0, False, 50, False, OwnBitmap, 20, 370, True, game.BradatroFont4, 24, False, True), _
                      20, 370, 300, 360, 0)

        Dim basex As Integer = 350
        Dim basey As Integer = 370

        'figureAdd
        addId = AddSubPart(New TextButtonPartClass("Add Figurine", 160, "", OwnBitmap, basex, basey, False, False), basex, basey, 160, 35)

        'figureUp
        'figureDown
        'figureDel
        'figureMirror
        If Me.figurineNr > -1 Then
            ' These detail controls are added only when a figurine is selected, so they index
            ' FigurinesList with figurineNr directly.
            basey += 45

            figureUp = AddSubPart(New TextButtonPartClass("Up", 60, "", OwnBitmap, basex, basey, False, False), basex, basey, 60, 35)
            ' The readouts come straight from Data3 (zoom percent) and from Data1 and Data2 (raw
            ' coordinate).
            DrawMod.DrawTextColouredBradatro(g, "Zoom Scale: " & game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr).ToString & "%", game.BradatroFont4, basex + 100, basey + 9, Color.White)
            DrawMod.DrawTextColouredBradatro(g, "Raw Coordinate: " & game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr).ToString & "," & game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr).ToString, game.BradatroFont4, basex + 100, basey + 9 + 19, Color.White)
            basey += 35
            figureDown = AddSubPart(New TextButtonPartClass("Down", 60, "", OwnBitmap, basex, basey, False, False), basex, basey, 60, 35)

            basey += 45
            figureDel = AddSubPart(New TextButtonPartClass("Delete Figurine", 160, "", OwnBitmap, basex, basey, False, False), basex, basey, 160, 35)

            basey += 45
            ' Data4 = 1 means the figurine is stored mirrored.
            If game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr) = 1 Then
                figureMirror = AddSubPart(New ButtonPartClass(game.BUTTONFLAGGED), basex, basey, 32, 16)
            Else
                figureMirror = AddSubPart(New ButtonPartClass(game.BUTTONUNFLAGGED), basex, basey, 32, 16)
            End If
            DrawMod.DrawTextColouredBradatro(g, "Mirrored", game.BradatroFont4, basex + 40, basey - 3, Color.White)
            basey += 45
        End If

        ' Copy All From sits below the detail block, or at 415, 45 pixels under Add Figurine, when
        ' nothing is selected.
        basey += 45
        copyId = AddSubPart(New TextButtonPartClass("Copy All From", 160, "Select another Dynamic Gfx to copy", OwnBitmap, basex, basey, False, False), basex, basey, 160, 35)


    End Sub

    ''' <summary>
    ''' Fills the right panel with thumbnails of every table row that shares the current art code
    ''' and clothing mode, so the user can pick another graphic for the selected figurine; with no
    ''' selection nothing is drawn. Rows whose pose matches the selected figurine's pose get a green
    ''' highlight, and a sideways illustration thumbnail is appended when the type has one.
    ''' </summary>
    Public Sub doThumbnails(ByRef g As Graphics)

        DrawMod.DrawBlock(g, 660, 60, 600, 680, 0, 0, 0, 100)

        Dim a As Integer 'a=row nr 
        Dim b As Integer 'b = row nr from listId
        Dim c As Integer
        Dim q As String 'mouseover for thumbnail
        Dim i1 As Integer 'dynamic gfx id
        Dim i2 As String 'filename

        Dim grabId As Integer
        Dim artCode1 As Integer
        Dim poseId As Integer
        Dim clothingId As Integer

        Dim SListDone As New SimpleList

        If Me.figurineNr < 0 Then Exit Sub
        ' grabId is the selected figurine's graphic id; only ids below 500100 have a table row, so
        ' for the sideways illustration b and c stay -1 and no row gets a pose highlight.
        grabId = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr)
        b = -1
        If grabId < 500100 Then
            b = game.Data.dynamicGfxId(grabId)
        End If
        c = -1
        If b > -1 Then
            c = Val(game.Data.StringListObj(slot).Data(b, 7))
        End If

        ' Column 6 is the art code, 8 the clothing code and 7 the pose. Column 0 holds the graphic
        ' id, which is stored as the list Id and mapped back to a row with dynamicGfxId in the
        ' drawing loop, while Data1 = 1 records a pose match.
        For a = 0 To game.Data.StringListObj(slot).Length
            '0=num
            i1 = Val(game.Data.StringListObj(slot).Data(a, 0))
            artCode1 = Val(game.Data.StringListObj(slot).Data(a, 6))
            If artCode1 = Me.artCode Then
                clothingId = Val(game.Data.StringListObj(slot).Data(a, 8))
                If clothingId = Me.clothingMode Then
                    poseId = Val(game.Data.StringListObj(slot).Data(a, 7))
                    If poseId = c Then
                        SListDone.Add(i1, 1, 1, 0, 0, 0, 0, False)
                    Else
                        SListDone.Add(i1, 1, 0, 0, 0, 0, 0, False)
                    End If
                End If
            End If
        Next


        Dim left1 As Integer = 670
        Dim top1 As Integer = 70
        Dim bmpNr As Integer
        ' Thumbnails are drawn at 40 percent, so a 150x200 source becomes 60x80.
        Dim fract As Integer = 40
        Dim x As Integer
        Dim y As Integer
        Dim srcX As Integer
        Dim srcY As Integer
        Dim w As Integer
        Dim h As Integer
        Dim artCode As Integer
        Dim clothing As Integer
        Dim poseCode As Integer
        Dim w2 As Integer
        Dim h2 As Integer
        ' hold1 tracks the tallest thumbnail so far in the current row.
        Dim hold1 As Integer

        For a = 0 To SListDone.Counter
            i1 = SListDone.Id(a)
            b = game.Data.dynamicGfxId(i1)

            x = Val(game.Data.StringListObj(slot).Data(b, 0))
            ' Column 1 is one-based; minus one, it indexes EventPicNr, which gives the bitmap
            ' store id of the sheet.
            y = Val(game.Data.StringListObj(slot).Data(b, 1)) - 1
            srcX = Val(game.Data.StringListObj(slot).Data(b, 2))
            srcY = Val(game.Data.StringListObj(slot).Data(b, 3))
            w = Val(game.Data.StringListObj(slot).Data(b, 4))
            h = Val(game.Data.StringListObj(slot).Data(b, 5))
            artCode = Val(game.Data.StringListObj(slot).Data(b, 6))
            poseCode = Val(game.Data.StringListObj(slot).Data(b, 7))
            clothing = Val(game.Data.StringListObj(slot).Data(b, 8))
            i2 = game.Data.StringListObj(slot).Data(b, 10)

            w2 = CInt(w * fract / 100)
            h2 = CInt(h * fract / 100)

            'newline nr
            If left1 + w2 > 1270 Then
                ' Wraps when the next thumbnail would pass x 1270. Each new row starts at 690, not
                ' the first row's 670, and moves down by the row's tallest height plus 30 for the
                ' caption, so with hold1 = 80 and top1 = 70 the next row starts at 180.
                left1 = 690
                top1 += hold1 + 30
                hold1 = h2
            End If

            If SListDone.Data1(a) = 1 Then
                DrawMod.DrawBlock(g, left1, top1, w2, h2, 0, 255, 0, 100)
            End If
            bmpNr = game.Data.EventPicNr(y)
            If h2 > hold1 Then hold1 = h2

            ' The source is inset by 2 pixels on each side, so a 150-wide cell is read as 146
            ' pixels starting at srcX + 2.
            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(bmpNr), New Rectangle(srcX + 2, srcY + 2, w - 4, h - 4), New Rectangle(left1, top1, w2, h2))
            q = "Filename source: " & i2 & vbCrLf
            q = q & "ArtCode ID = " & artCode.ToString & vbCrLf
            q = q & "PoseCode ID = " & poseCode.ToString & vbCrLf
            q = q & "ClothingCode ID = " & clothing.ToString & vbCrLf
            i2 = i2.Replace(".png", "")
            DrawMod.DrawTextColouredConsoleMultiline(g, i2, game.BradatroFont5, left1 - 25, top1 + h2 + 5, Color.LightGray, w2 + 50, 50, True)

            ' The mouse area includes the 30-pixel caption and carries the graphic id x, which
            ' HandleMouseClick writes into the selected figurine's Id.
            Me.AddMouse(New Rectangle(left1, top1, w2, h2 + 30), "Figurine Type ID = " & x.ToString & vbCrLf, q, x)
            left1 += w2 + 40
        Next

        'check if there is a sideways sprite at all
        If game.Data.SFTypeObj(Me.sfTypeNr).SidewaysSpriteID > -1 And InStr(game.Data.SFTypeObj(Me.sfTypeNr).SidewaysFileName.ToLower, "trans") < 1 Then

            ' The sideways thumbnail appears only when the type has a sprite whose file name does
            ' not contain trans in any letter case; it uses the fixed id 500101 and the whole
            ' sprite as its source.
            x = 500101
            i2 = game.Data.SFTypeObj(Me.sfTypeNr).SidewaysFileName
            w = BitmapStore.GetWidth(game.Data.SFTypeObj(Me.sfTypeNr).SidewaysSpriteID)
            h = BitmapStore.Getheight(game.Data.SFTypeObj(Me.sfTypeNr).SidewaysSpriteID)
            bmpNr = game.Data.SFTypeObj(Me.sfTypeNr).SidewaysSpriteID

            w2 = CInt(w * fract / 100)
            h2 = CInt(h * fract / 100)

            'newline nr
            If left1 + w2 > 1270 Then
                left1 = 690
                top1 += hold1 + 30
                hold1 = h2
            End If

            ' Highlighted when the selected figurine is itself the sideways illustration.
            If grabId = 500101 Then
                DrawMod.DrawBlock(g, left1, top1, w2, h2, 0, 255, 0, 100)
            End If
            If h2 > hold1 Then hold1 = h2

            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(bmpNr), New Rectangle(0, 0, w, h), New Rectangle(left1, top1, w2, h2))
            q = "Filename source: " & i2 & vbCrLf
            i2 = i2.Replace(".png", "")
            DrawMod.DrawTextColouredConsoleMultiline(g, i2, game.BradatroFont5, left1 - 25, top1 + h2 + 5, Color.LightGray, w2 + 50, 50, True)

            Me.AddMouse(New Rectangle(left1, top1, w2, h2 + 30), "Sideways Illustration", q, x)

        End If


    End Sub

    ''' <summary>
    ''' Appends a figurine that shows the cached graphic for the current art code, at raw position
    ''' 180,220 with zoom 100 and no mirroring, and selects it. After Add, Counter is the last
    ''' index, so figurineNr points at the new entry.
    ''' </summary>
    Public Sub AddFigurine()

        'dynamicGfxId=the imageid in DynamicGfxList with the starting x, raw, and artcodes
        Dim dynamicGfxId As Integer = game.Data.dynamicGfxCache(15, artCode, 1) 'SAMPLEPIC 15, 1st of the artCode
        ' Column 0 of that row is the graphic id stored as the figurine's Id.
        Dim artGraph As Integer = Val(game.Data.StringListObj(slot).Data(dynamicGfxId, 0))

        game.Data.SFTypeObj(sfTypeNr).FigurinesList.Add(artGraph, 0, 180, 220, 100, 0, 0, False, False)

        figurineNrList = New SimpleList
        figurineNrList.Add(game.Data.SFTypeObj(sfTypeNr).FigurinesList.Counter, 1, 0, 0, 0, 0, 0, True)
        figurineNr = game.Data.SFTypeObj(sfTypeNr).FigurinesList.Counter

    End Sub

    ''' <summary>
    ''' Ends any drag that a click on a figurine started; SetFlag is not called here.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim retvar As New WindowReturnClass

        'reset
        If movingFigurine = True Then
            movingFigurine = False
        End If

        Return retvar

    End Function

    ''' <summary>
    ''' While dragging, moves the selected figurine by the distance the mouse travelled since the
    ''' last event, then redraws. The start point moves to the current position each time, so only
    ''' the increment is applied: going from 200,150 to 205,148 adds 5 to Data1 and -2 to Data2.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass

        Dim retvar As WindowReturnClass = MyBase.HandleMouseMove(x, y)

        ' A drag with no selection is cancelled.
        If movingFigurine = True And figurineNr > -1 Then
            Dim tx As Integer = x
            Dim ty As Integer = y
            x -= movingStartX
            y -= movingStartY
            movingStartX = tx
            movingStartY = ty
            ' No redraw while the mouse has not actually moved.
            If x <> 0 Or y <> 0 Then
                MoveFigureDelta(x, y)
                Me.DoStuff()
                retvar.SetFlag(True)
                Return retvar
            End If
        Else
            If movingFigurine = True Then movingFigurine = False
        End If

        Return retvar

    End Function

    ''' <summary>
    ''' Applies pending mouse-wheel steps as zoom on the selected figurine. Each notch forward
    ''' lowers Data3 by 4 and each notch back raises it by 4, clamped to 20 to 100: zoom 100 with a
    ''' wheel value of 2 gives 92, and zoom 20 with -30 gives 140, clamped to 100.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim retvar As New WindowReturnClass()
        If Me.figurineNr < 0 Then Return retvar
        ' Skipped while the window is minimised, unless the battle timer is active.
        If game.FormRef.WindowState = FormWindowState.Minimized And game.EditObj.BattleTimerActive = False Then Return retvar
        ' Nothing to do without wheel input; once consumed, the wheel value is reset to 0.
        If game.EditObj.MouseWheel = 0 Then Return retvar

        'resolution positions
        Dim x As Integer = 20
        Dim y As Integer = 70
        Dim w As Integer = 440
        Dim h As Integer = y + 240

        Dim f As Integer
        Dim a As Integer 'item id

        a = Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr)
        f = Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr)

        If game.EditObj.MouseWheel > 0 Then
            For Counter1 = 1 To game.EditObj.MouseWheel
                f -= 4
            Next
            game.EditObj.MouseWheel = 0
            game.EditObj.MouseWheelWait = 4
        End If

        If game.EditObj.MouseWheel < 0 Then
            For Counter1 = -1 To game.EditObj.MouseWheel Step -1
                f += 4
            Next
            game.EditObj.MouseWheel = 0
            game.EditObj.MouseWheelWait = 4
        End If

        If f < 20 Then f = 20
        If f > 100 Then f = 100

        Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr) = f

        ' A full redraw shows the new zoom in both the preview and the readout.
        DoStuff()

        retvar.SetFlag(True)
        Return retvar

    End Function

    ''' <summary>
    ''' Sets the selected figurine's raw position so that, at 100 percent zoom, its source box is
    ''' centred on the screen point x,y. The position is stored as left edge and bottom edge in
    ''' preview coordinates: a mouse at 300,200 on a 100x160 graphic gives 300-20-50 = 230 and
    ''' 200-70+80 = 210.
    ''' </summary>
    Public Function MoveFigure(ByVal x As Integer, ByVal y As Integer)

        Dim a As Integer 'item id
        Dim b As Integer 'dynamicGfx
        Dim sourcew As Integer
        Dim sourceh As Integer

        Dim x2 As Integer = 20
        Dim y2 As Integer = 70
        Dim w2 As Integer = 440
        Dim h2 As Integer = y2 + 240

        ' Needs a selected figurine whose Id has a table row; that row's columns 4 and 5 give the
        ' unscaled width and height.
        a = Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr)
        b = Me.game.Data.dynamicGfxId(a)
        sourcew = Val(Me.game.Data.StringListObj(Me.slot).Data(b, 4))
        sourceh = Val(Me.game.Data.StringListObj(Me.slot).Data(b, 5))

        x -= x2
        y -= y2

        'the mouse at this point in picture coordinates
        x -= CInt(sourcew / 2)
        y += CInt(sourceh / 2)

        Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr) = x
        Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr) = y

    End Function

    ''' <summary>
    ''' Shifts the selected figurine's raw position by a screen delta; HandleMouseMove calls it only
    ''' while a figurine is selected.
    ''' </summary>
    Public Function MoveFigureDelta(ByVal x As Integer, ByVal y As Integer)

        Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr) += x
        Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr) += y

    End Function

    ''' <summary>
    ''' Handles a click in three stages and returns at the first that applies. Clicks inside the
    ''' preview select, deselect or start dragging a figurine; clicks on a thumbnail area swap the
    ''' selected figurine's graphic; clicks on sub-parts run the matching button or list action.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim retvar As New WindowReturnClass()

        Dim a As Integer 'item id
        Dim b2 As Integer

        Dim e As Integer
        Dim f As Integer
        Dim i As Integer
        Dim j As Integer
        Dim w As String
        Dim z As Integer
        Dim ai As Integer
        Dim ap As Integer
        Dim ar As Integer
        Dim at As Integer

        'check for image clicking for picking a type of image
        Dim x2 As Integer = 20
        Dim y2 As Integer = 70
        Dim w2 As Integer = 440
        Dim h2 As Integer = y2 + 240

        ' Preview bounds are x from 20 up to 440 and y from 70 up to 310, the 420x240 canvas drawn
        ' by DoCore; here w2 and h2 act as right and bottom edges, not sizes.
        If x >= x2 And y >= y2 And x < w2 And y < h2 Then

            'remove?
            If Me.figurineNr > -1 And b = 2 Then
                'Not clicked on a specific Type, and is a right mouse button, so remove this person
                Me.figurineNr = -1
                ' A right click inside the preview with a selection clears it; without a
                ' selection, a right click drops through to the thumbnail and button checks.
                figurineNrList = New SimpleList
                If Me.figurineNr > -1 Then figurineNrList.Add(Me.figurineNr, 1, 0, 0, 0, 0, 0, True)
                DoStuff()
                retvar.SetFlag(True)
                Return retvar
            End If

            ' A left click picks the figurine under the mouse in up to two passes. Pass 1 accepts
            ' only a figurine whose pixel under the click has alpha above 100; if none is found,
            ' pass 2 takes the first one whose box contains the click. Coordinates are shifted
            ' into preview space first.
            If b = 1 Then
                Me.figurineNr = -1
                x -= x2
                y -= y2

                ' ii is the pass number; setting it to 99 on a hit makes the increment below
                ' exceed 2 and leave the loop.
                Dim ii As Integer = 1
                Do While Me.figurineNr = -1
                    ' Scanned from the highest index down, so where boxes overlap the higher index
                    ' is tested first.
                    For a = Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Counter To 0 Step -1
                        ' imgRectList entries follow figurine indexes, as DrawDynamicGfx filled
                        ' them during the last DoCore.
                        If x >= Me.imgRectList.Data1(a) And y >= Me.imgRectList.Data2(a) Then
                            If x <= Me.imgRectList.Data1(a) + Me.imgRectList.Data3(a) And y <= Me.imgRectList.Data2(a) + Me.imgRectList.Data4(a) Then

                                If ii = 2 Then

                                    'pass 2, click on first image drawn within the box, regardless if non-transparent
                                    Me.figurineNr = a
                                    figurineNrList = New SimpleList
                                    If Me.figurineNr > -1 Then figurineNrList.Add(Me.figurineNr, 1, 0, 0, 0, 0, 0, True)
                                    Exit For

                                ElseIf ii = 1 Then


                                    'sideways or figurine image?
                                    If Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(a) < 500100 Then
                                        ' Ids below 500100 are table graphics; 500101, the
                                        ' sideways illustration, is marked with -2.
                                        b2 = Me.game.Data.dynamicGfxId(Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(a))
                                    ElseIf Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(a) = 500101 Then
                                        b2 = -2
                                    End If


                                    If b2 > -1 Then

                                        ' Source cell of the graphic on its sheet: column 1 is the
                                        ' one-based sheet number, 2 and 3 the offset, 4 and 5 the
                                        ' size.
                                        Dim bmpnr As Integer = Val(game.Data.StringListObj(Me.slot).Data(b2, 1)) - 1
                                        Dim px As Integer = Val(game.Data.StringListObj(slot).Data(b2, 2))
                                        Dim py As Integer = Val(game.Data.StringListObj(slot).Data(b2, 3))
                                        Dim bmpw As Integer = Val(game.Data.StringListObj(Me.slot).Data(b2, 4))
                                        Dim bmph As Integer = Val(game.Data.StringListObj(Me.slot).Data(b2, 5))
                                        Dim x3 As Integer = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(a)
                                        Dim y3 As Integer = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(a)
                                        ' Rebuilds where the figurine was drawn: the scaled image
                                        ' is centred horizontally within the unscaled width and
                                        ' its bottom sits at Data2. A 100x200 graphic at zoom 50
                                        ' with Data1 = 100 and Data2 = 220 covers x 125 to 175 and
                                        ' y 120 to 220.
                                        Dim w3 As Integer = CInt(bmpw * Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(a) / 100)
                                        Dim h3 As Integer = CInt(bmph * Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(a) / 100)
                                        x3 += CInt((bmpw - w3) / 2)
                                        y3 -= h3
                                        If x >= x3 And y >= y3 Then
                                            If x <= x3 + w3 And y <= y3 + h3 Then
                                                ' Maps the click back to unscaled source pixels; in
                                                ' the example above, a click at 150,170 gives 25,50
                                                ' and then 50,100.
                                                Dim dx As Integer = x - x3
                                                Dim dy As Integer = y - y3
                                                dx = CInt(dx * 100 / Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(a))
                                                dy = CInt(dy * 100 / Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(a))

                                                'mirror
                                                If (Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(a) = 1 And Me.mirroring = False) Or (Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(a) = 0 And Me.mirroring = True) Then
                                                    ' Flips horizontally when exactly one of the
                                                    ' figurine's mirror flag and the window's mirror
                                                    ' toggle is set, so the sampled pixel matches what
                                                    ' is shown.
                                                    dx = bmpw - dx
                                                End If

                                                ' Adds the cell offset so the pixel is read from the
                                                ' right place on the whole sheet.
                                                dx += px
                                                dy += py
                                                Dim bmpid As Integer = Me.game.Data.EventPicNr(bmpnr)
                                                ' When EventPicNr gives -1 the pixel test is
                                                ' skipped, and the figurine can only be picked in
                                                ' pass 2.
                                                If bmpid > -1 Then
                                                    Dim c As Color = BitmapStore.GetBitmap(bmpid).GetPixel(dx, dy)
                                                    ' Alpha above 100 of 255 counts as solid, so clicks
                                                    ' on transparent parts fall through to figurines
                                                    ' further down the scan.
                                                    If c.A > 100 Then
                                                        Me.figurineNr = a
                                                        figurineNrList = New SimpleList
                                                        If Me.figurineNr > -1 Then figurineNrList.Add(Me.figurineNr, 1, 0, 0, 0, 0, 0, True)
                                                        ii = 99
                                                        Exit For
                                                    End If
                                                End If

                                            End If
                                        End If

                                    ElseIf b2 = -2 Then

                                        'sideways illu

                                        Dim bmpnr As Integer = Me.game.Data.SFTypeObj(Me.sfTypeNr).SidewaysSpriteID
                                        ' The sideways illustration is treated as a fixed 420x240
                                        ' image at the sheet origin, read directly through
                                        ' SidewaysSpriteID.
                                        Dim px As Integer = 0
                                        Dim py As Integer = 0
                                        Dim bmpw As Integer = 420
                                        Dim bmph As Integer = 240
                                        Dim x3 As Integer = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(a)
                                        Dim y3 As Integer = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(a)
                                        Dim w3 As Integer = CInt(bmpw * Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(a) / 100)
                                        Dim h3 As Integer = CInt(bmph * Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(a) / 100)
                                        x3 += CInt((bmpw - w3) / 2)
                                        y3 -= h3
                                        If x >= x3 And y >= y3 Then
                                            If x <= x3 + w3 And y <= y3 + h3 Then
                                                Dim dx As Integer = x - x3
                                                Dim dy As Integer = y - y3
                                                dx = CInt(dx * 100 / Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(a))
                                                dy = CInt(dy * 100 / Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(a))

                                                'mirror
                                                If (Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(a) = 1 And Me.mirroring = False) Or (Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(a) = 0 And Me.mirroring = True) Then
                                                    dx = bmpw - dx
                                                End If

                                                dx += px
                                                dy += py
                                                Dim bmpid As Integer = bmpnr
                                                If bmpid > -1 Then
                                                    Dim c As Color = BitmapStore.GetBitmap(bmpid).GetPixel(dx, dy)
                                                    If c.A > 100 Then
                                                        Me.figurineNr = a
                                                        figurineNrList = New SimpleList
                                                        If Me.figurineNr > -1 Then figurineNrList.Add(Me.figurineNr, 1, 0, 0, 0, 0, 0, True)
                                                        ii = 99
                                                        Exit For
                                                    End If
                                                End If

                                            End If
                                        End If


                                    End If


                                End If

                            End If
                        End If
                    Next
                    ' After pass 1 without a hit, ii becomes 2 and the loop runs again; after pass
                    ' 2 it becomes 3 and the loop stops.
                    ii += 1
                    If ii > 2 Then
                        Exit Do
                    End If
                Loop

                ' A hit starts a drag from the click point, turned back into window coordinates by
                ' adding the preview origin; a miss clears the selection.
                If Me.figurineNr > -1 Then
                    movingFigurine = True
                    movingStartX = x + x2
                    movingStartY = y + y2
                    DoStuff()
                    retvar.SetFlag(True)
                    Return retvar
                Else
                    movingFigurine = False
                    figurineNrList = New SimpleList
                    DoStuff()
                    retvar.SetFlag(True)
                    Return retvar
                End If

            End If


        End If

        '<<<nonmove
        For j = 0 To MouseCounter
            ' Thumbnail mouse areas carry a graphic id, or 500101, as their data; a click on one
            ' replaces the selected figurine's Id and keeps its position, zoom and mirror flag.
            ' doThumbnails adds these areas only while a figurine is selected.
            If MouseData(j) > 0 Then
                If x > MouseRect(j).X And x < MouseRect(j).X + MouseRect(j).Width Then
                    If y > MouseRect(j).Y And y < MouseRect(j).Y + MouseRect(j).Height Then
                        If MouseData(j) > 0 And MouseData(j) < 1001000 Then

                            b2 = MouseData(j)

                            If b2 > -1 Then
                                Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr) = b2
                                movingFigurine = False
                            End If

                            DoStuff()
                            retvar.SetFlag(True)
                            Return retvar
                        End If

                    End If
                End If
            End If
        Next

        '<<<itemright
        If Me.SubPartCounter > -1 Then
            ' Finds the sub-part under the click, with strict bounds, and dispatches on its id.
            For i = 0 To Me.SubPartCounter
                If x > Me.SubPartX(i) And x < Me.SubPartX(i) + Me.SubPartW(i) Then
                    If y > Me.SubPartY(i) And y < Me.SubPartY(i) + Me.SubPartH(i) Then
                        Select Case SubPartID(i)
                            Case Me.figureMirror
                                ' Toggles the stored mirror flag; any value other than 0 becomes
                                ' 0.
                                If game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr) = 0 Then
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr) = 1
                                Else
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr) = 0
                                End If
                                Me.DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case Me.figureDel
                                ' Removes the figurine and selects the one before it, clamped to
                                ' the list. Deleting index 0 of three selects the new index 0;
                                ' deleting the only figurine leaves Counter at -1, so figurineNr
                                ' ends at -1 and nothing is selected.
                                Me.game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.RemoveNr(Me.figurineNr)
                                Me.figurineNr -= 1
                                If figurineNr < 0 Then figurineNr = 0
                                If figurineNr > game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Counter Then
                                    figurineNr = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Counter
                                End If
                                'item related
                                Me.figurineNrList = New SimpleList
                                If Me.figurineNr > -1 Then Me.figurineNrList.Add(Me.figurineNr, 1, 0, 0, 0, 0, 0, True)
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case Me.figureUp 'move existing object up
                                ' Swaps all seven fields (Id, Weight and Data1 to Data5) with the
                                ' previous entry and moves the selection with it; at index 0
                                ' nothing changes and the Select ends without setting the redraw
                                ' flag.
                                If figurineNr > 0 Then
                                    'swap item with the one above it
                                    z = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr)
                                    ai = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Weight(Me.figurineNr)
                                    ap = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr)
                                    ar = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr)
                                    at = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr)
                                    e = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr)
                                    f = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data5(Me.figurineNr)

                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr - 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Weight(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Weight(Me.figurineNr - 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr - 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr - 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr - 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr - 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data5(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data5(Me.figurineNr - 1)

                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr - 1) = z
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Weight(Me.figurineNr - 1) = ai
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr - 1) = ap
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr - 1) = ar
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr - 1) = at
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr - 1) = e
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data5(Me.figurineNr - 1) = f

                                    'item related
                                    Me.figurineNr -= 1
                                    Me.figurineNrList = New SimpleList
                                    Me.figurineNrList.Add(Me.figurineNr, 1, 0, 0, 0, 0, 0, True)
                                    DoStuff()
                                    retvar.SetFlag(True)
                                    Return retvar

                                End If

                            Case Me.figureDown 'move existing object down
                                ' Same swap with the next entry; at the last index nothing
                                ' changes.
                                If figurineNr < game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Counter Then
                                    'swap item with the one below it
                                    z = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr)
                                    ai = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Weight(Me.figurineNr)
                                    ap = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr)
                                    ar = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr)
                                    at = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr)
                                    e = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr)
                                    f = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data5(Me.figurineNr)

                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr + 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Weight(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Weight(Me.figurineNr + 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr + 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr + 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr + 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr + 1)
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data5(Me.figurineNr) = game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data5(Me.figurineNr + 1)

                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Id(Me.figurineNr + 1) = z
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Weight(Me.figurineNr + 1) = ai
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data1(Me.figurineNr + 1) = ap
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data2(Me.figurineNr + 1) = ar
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data3(Me.figurineNr + 1) = at
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data4(Me.figurineNr + 1) = e
                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList.Data5(Me.figurineNr + 1) = f

                                    'item related
                                    Me.figurineNr += 1
                                    Me.figurineNrList = New SimpleList
                                    Me.figurineNrList.Add(Me.figurineNr, 1, 0, 0, 0, 0, 0, True)
                                    DoStuff()
                                    retvar.SetFlag(True)
                                    Return retvar

                                End If

                            Case Me.OpListId
                                ' The list returns the clicked item's value, which DoTab1 set to
                                ' the figurine index, or -1.
                                b2 = Me.SubPartList(i).Click(x - Me.SubPartX(i), y - Me.SubPartY(i), 1)
                                Me.SubPartFlag(i) = True
                                If b2 > -1 Then

                                    Me.figurineNr = b2
                                    Me.figurineNrList = New SimpleList
                                    Me.figurineNrList.Add(b2, 1, 0, 0, 0, 0, 0, True)

                                Else

                                    Me.figurineNr = -1
                                    Me.figurineNrList = New SimpleList

                                End If
                                movingFigurine = False
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar

                            Case artDown
                                ' Art codes run 1 to 9 and 21 to 26, and stepping skips the gap:
                                ' down from 21 reaches 20 and jumps to 9, up from 9 reaches 10 and
                                ' jumps to 21, and the ends stay at 1 and 26.
                                artCode -= 1
                                If artCode < 1 Then artCode = 1
                                If artCode = 20 Then artCode = 9
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case artUp
                                artCode += 1
                                If artCode > 26 Then artCode = 26
                                If artCode = 10 Then artCode = 21
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar

                            Case prepDown
                                ' Steps by 10 within 0 to 130.
                                winterPrep -= 10
                                If winterPrep < 0 Then winterPrep = 0
                                If winterPrep > 130 Then winterPrep = 130
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case prepUp
                                winterPrep += 10
                                If winterPrep < 0 Then winterPrep = 0
                                If winterPrep > 130 Then winterPrep = 130
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar

                            Case clothingDown
                                ' Kept to the four clothing modes that DoCore handles.
                                clothingMode -= 1
                                If clothingMode < 1 Then clothingMode = 1
                                If clothingMode > 4 Then clothingMode = 4
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case clothingUp
                                clothingMode += 1
                                If clothingMode < 1 Then clothingMode = 1
                                If clothingMode > 4 Then clothingMode = 4
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar

                            Case landDown
                                ' 0 is no background and 1 to 4 are the loaded landscape slots.
                                landscape -= 1
                                If landscape < 0 Then landscape = 0
                                If landscape > 4 Then landscape = 4
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case landUp
                                landscape += 1
                                If landscape < 0 Then landscape = 0
                                If landscape > 4 Then landscape = 4
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case rerollId
                                ' Next excludes 144500, so this seed lies between 1000 and 144499,
                                ' a wider range than the constructor's.
                                rerollRandy = DrawMod.RandyNumber.Next(1000, 144500)
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case flagBounding
                                bounding = Not (bounding)
                                Me.DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case flagMirror
                                mirroring = Not (mirroring)
                                Me.DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case artCodeButId
                                ' An empty reply, as from a cancelled box, keeps the art code.
                                ' Other input is read with Val, so 22abc gives 22, while text with
                                ' no leading number gives 0, which is rejected and the previous
                                ' code restored.
                                w = InputBox("1-9 are Axis ArtCodes. 21-26 are Sov ArtCodes. Give new ArtCode.", "Shadow Empire : Planetary Conquest", Me.artCode.ToString)
                                If w.Length > 0 Then
                                    ai = Me.artCode
                                    Me.artCode = CInt(Val(w))
                                    If Me.artCode >= 1 And Me.artCode <= 9 Then
                                    ElseIf Me.artCode >= 21 And Me.artCode <= 26 Then
                                    Else
                                        Me.artCode = ai
                                        MsgBox("Sorry there, that is an invalid ArtCode", , "Shadow Empire : Planetary Conquest")
                                    End If
                                End If
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case but1id

                                TData = Nothing
                                ' Returns command 6 with value 0 to the caller and asks for a
                                ' redraw.
                                retvar.AddCommand(6, 0)
                                retvar.SetFlag(True)
                                Return retvar
                            Case Me.addId
                                ' AddFigurine also selects the new figurine; any drag is
                                ' cancelled.
                                AddFigurine()
                                movingFigurine = False
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar
                            Case Me.copyId
                                ' The number entered indexes SFTypeObj; empty input, -1 or
                                ' anything outside 0 to SFTypeCounter leaves the list as it is. A
                                ' valid slot replaces this type's whole figurine list with the
                                ' Clone of that slot's list and clears the selection.
                                w = InputBox("Which Trooptype Slot# to copy? -1=cancel", "Shadow Empire : Planetary Conquest")
                                a = -1
                                If w.Trim.Length > 0 Then a = CInt(Val(w))
                                If a >= 0 And a <= game.Data.SFTypeCounter Then

                                    game.Data.SFTypeObj(Me.sfTypeNr).FigurinesList = game.Data.SFTypeObj(a).FigurinesList.Clone

                                    Me.figurineNr = -1
                                    Me.figurineNrList = New SimpleList

                                End If
                                DoStuff()
                                retvar.SetFlag(True)
                                Return retvar

                        End Select
                        ' Reached for a sub-part without a case here, or for Up and Down at the
                        ' ends of the list; the redraw flag is not set.
                        Return retvar
                    End If
                End If
            Next
        End If


        ' The click matched nothing this window handles.
        retvar.SetFlag(False)
        Return retvar

    End Function

End Class
