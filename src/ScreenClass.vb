Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Base of every full screen Form1 shows (Form1.Screeny). A screen holds a background, a list of
''' windows at screen positions and its own mouse regions. Form1 hands it input and timer ticks;
''' the screen passes them to its windows and turns the WindowReturnClass each window gives into the
''' ScreenReturnClass Form1 reads (NewScreen, OpenPopUp, ClosePopUp, flag = repaint). Paint composes
''' the background, the windows and the tooltip into the screen's own bitmap.
''' Windows are known by the id AddWindow returns (ids start at 1, so 0 or less means none); GetNr
''' turns an id into the index into the Window arrays, which shift when a window is removed.
''' </summary>
Public Class ScreenClass
    Public Game As GameClass
    Public FormRef As Form1
    ''' <summary>
    ''' Screen-sized background: black with the background sprite tiled over it. Subclasses may
    ''' draw on it; windows copy pieces of it as their own backgrounds.
    ''' </summary>
    Public OwnBackground As Bitmap
    ''' <summary>
    ''' The composed frame Paint returns.
    ''' </summary>
    Public OwnBitmap As Bitmap
    ''' <summary>
    ''' True once the screen has a bitmap to show; Form1 copies nothing to the form before that.
    ''' </summary>
    Public HasOwnBitmap As Boolean
    ''' <summary>
    ''' When False (the default) right clicks are not passed to the windows.
    ''' </summary>
    Public AllowRightMouse As Boolean
    ''' <summary>
    ''' The pointer is over the minimize (doMinimize) or quit (doQuit) zone at the top right.
    ''' </summary>
    Public doMinimize As Boolean
    Public doQuit As Boolean

    Public WindowList() As WindowClass
    Public WindowX() As Integer
    Public WindowY() As Integer
    Public WindowW() As Integer
    Public WindowH() As Integer
    Public WindowID() As Integer
    ''' <summary>
    ''' True when the window must be painted again before it is composed into the frame.
    ''' </summary>
    Public WindowFlag() As Boolean
    ''' <summary>
    ''' Index of the last window, -1 when there is none.
    ''' </summary>
    Public WindowCounter As Integer
    Private WindowIdCounter As Integer
    ''' <summary>
    ''' WindowID of the window that last reported a hover overlay, 0 or less when none.
    ''' </summary>
    Public LastOverlayWindow As Integer

    ''' <summary>
    ''' Tooltip regions in screen coordinates. MouseData above 0 marks a clickable region.
    ''' </summary>
    Public MouseCounter As Integer
    Public MouseRect() As Rectangle
    Public MouseTitle() As String
    Public MouseText() As String
    Public MouseData() As Integer
    Public MouseData2() As Integer

    ''' <summary>
    ''' The pixels under the tooltip last drawn, put back before the next frame.
    ''' </summary>
    Private TipBackup As Bitmap
    Private TipRect As Rectangle

    ''' <summary>
    ''' tBackSprite is a BitmapStore id (-1 for a plain black background).
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tBackSprite As Integer, ByVal tformref As Form1)
        Dim g As Graphics
        Dim w As Integer
        Dim h As Integer

        Game = tGame
        FormRef = tformref
        WindowCounter = -1
        ReDim WindowList(0)
        ReDim WindowX(0)
        ReDim WindowY(0)
        ReDim WindowW(0)
        ReDim WindowH(0)
        ReDim WindowID(0)
        ReDim WindowFlag(0)
        ClearMouse()

        w = Math.Max(1, Game.ScreenWidth)
        h = Math.Max(1, Game.ScreenHeight)
        OwnBackground = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        OwnBackground.SetResolution(DPIx, DPIy)
        g = Graphics.FromImage(OwnBackground)
        g.Clear(Color.Black)
        If tBackSprite > -1 Then
            DrawRepeatingBackground(g, tBackSprite, 0, 0, w, h)
        End If
        g.Dispose()

        OwnBitmap = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DPIx, DPIy)
        HasOwnBitmap = True
    End Sub

    ''' <summary>
    ''' Adds a window at (x, y) with size (w, h) and returns its id. It is flagged for painting.
    ''' </summary>
    Public Function AddWindow(ByVal tWindow As WindowClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Integer
        WindowCounter = WindowCounter + 1
        WindowIdCounter = WindowIdCounter + 1
        ReDim Preserve WindowList(WindowCounter)
        ReDim Preserve WindowX(WindowCounter)
        ReDim Preserve WindowY(WindowCounter)
        ReDim Preserve WindowW(WindowCounter)
        ReDim Preserve WindowH(WindowCounter)
        ReDim Preserve WindowID(WindowCounter)
        ReDim Preserve WindowFlag(WindowCounter)
        WindowList(WindowCounter) = tWindow
        WindowX(WindowCounter) = x
        WindowY(WindowCounter) = y
        WindowW(WindowCounter) = w
        WindowH(WindowCounter) = h
        WindowID(WindowCounter) = WindowIdCounter
        WindowFlag(WindowCounter) = True
        Return WindowIdCounter
    End Function

    ''' <summary>
    ''' Removes and frees the window with this id. An unknown id does nothing.
    ''' </summary>
    Public Sub RemoveWindow(ByVal tId As Integer)
        Dim nr As Integer
        Dim i As Integer
        nr = -1
        For i = 0 To WindowCounter
            If WindowID(i) = tId Then
                nr = i
                Exit For
            End If
        Next i
        If nr = -1 Then Exit Sub

        If Not IsNothing(WindowList(nr)) Then WindowList(nr).Dispose()
        If LastOverlayWindow = tId Then LastOverlayWindow = 0
        For i = nr To WindowCounter - 1
            WindowList(i) = WindowList(i + 1)
            WindowX(i) = WindowX(i + 1)
            WindowY(i) = WindowY(i + 1)
            WindowW(i) = WindowW(i + 1)
            WindowH(i) = WindowH(i + 1)
            WindowID(i) = WindowID(i + 1)
            WindowFlag(i) = WindowFlag(i + 1)
        Next i
        WindowCounter = WindowCounter - 1
        If WindowCounter > -1 Then
            ReDim Preserve WindowList(WindowCounter)
            ReDim Preserve WindowX(WindowCounter)
            ReDim Preserve WindowY(WindowCounter)
            ReDim Preserve WindowW(WindowCounter)
            ReDim Preserve WindowH(WindowCounter)
            ReDim Preserve WindowID(WindowCounter)
            ReDim Preserve WindowFlag(WindowCounter)
        Else
            WindowList(0) = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The index of the window with this id. An id that is not there (such as a slot field left
    ''' at 0) gives 0.
    ''' </summary>
    Public Function GetNr(ByVal tId As Integer) As Integer
        Dim i As Integer
        For i = 0 To WindowCounter
            If WindowID(i) = tId Then Return i
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' True when one of the screen's windows is of type tType.
    ''' </summary>
    Public Function WindowPresent(ByVal tType As Type) As Boolean
        Dim i As Integer
        For i = 0 To WindowCounter
            If Not IsNothing(WindowList(i)) Then
                If WindowList(i).GetType() Is tType Then Return True
            End If
        Next i
        Return False
    End Function

    ''' <summary>
    ''' The window with this id drops its hover look and is flagged for painting.
    ''' </summary>
    Public Sub ClearOverlaySpecificWindow(ByVal tId As Integer)
        Dim i As Integer
        For i = 0 To WindowCounter
            If WindowID(i) = tId Then
                WindowList(i).ClearOverlay()
                WindowFlag(i) = True
            End If
        Next i
        LastOverlayWindow = 0
    End Sub

    Public Sub AddMouse(ByVal trect As Rectangle, ByVal ttitle As String, Optional ByVal ttext As String = "", Optional ByVal tdata As Integer = -1, Optional ByVal tdata2 As Integer = -1)
        MouseCounter = MouseCounter + 1
        ReDim Preserve MouseRect(MouseCounter)
        ReDim Preserve MouseTitle(MouseCounter)
        ReDim Preserve MouseText(MouseCounter)
        ReDim Preserve MouseData(MouseCounter)
        ReDim Preserve MouseData2(MouseCounter)
        MouseRect(MouseCounter) = trect
        MouseTitle(MouseCounter) = ttitle
        MouseText(MouseCounter) = ttext
        MouseData(MouseCounter) = tdata
        MouseData2(MouseCounter) = tdata2
    End Sub

    Public Sub ClearMouse()
        MouseCounter = -1
        ReDim MouseRect(0)
        ReDim MouseTitle(0)
        ReDim MouseText(0)
        ReDim MouseData(0)
        ReDim MouseData2(0)
    End Sub

    ''' <summary>
    ''' Every window is painted again at the next Paint.
    ''' </summary>
    Public Sub FlagAll()
        Dim i As Integer
        For i = 0 To WindowCounter
            WindowFlag(i) = True
        Next i
    End Sub

    ''' <summary>
    ''' Every window refreshes its content from the game data and is drawn again in full (used
    ''' when a pop-up closes over this screen).
    ''' </summary>
    Public Sub FlagAllIncludingRefresh()
        Dim i As Integer
        For i = 0 To WindowCounter
            WindowList(i).DoRefresh()
            WindowList(i).FlagAll()
            WindowFlag(i) = True
        Next i
    End Sub

    ''' <summary>
    ''' Every window refreshes its content from the game data.
    ''' </summary>
    Public Sub DoRefresh()
        Dim i As Integer
        For i = 0 To WindowCounter
            WindowList(i).DoRefresh()
            WindowFlag(i) = True
        Next i
    End Sub

    ''' <summary>
    ''' Index of the top window (the last added) whose rectangle holds (x, y), -1 when none.
    ''' </summary>
    Private Function WindowAt(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i As Integer
        For i = WindowCounter To 0 Step -1
            If x >= WindowX(i) And x < WindowX(i) + WindowW(i) And y >= WindowY(i) And y < WindowY(i) + WindowH(i) Then
                Return i
            End If
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Copies a window's answer into the screen's: command 3 gives a new screen, 5 opens the pop-up
    ''' screen in the data, 6 closes the pop-up. Returns True when one of those was found; the
    ''' commands after it are not read.
    ''' </summary>
    Private Function ReadWindowReturn(ByVal wr As WindowReturnClass, ByVal sr As ScreenReturnClass) As Boolean
        Dim c As Integer
        For c = 0 To wr.Counter
            If wr.CommandType(c) = 3 Then
                sr.NewScreen = wr.CommandData(c)
                sr.flag = True
                Return True
            ElseIf wr.CommandType(c) = 5 Then
                sr.OpenPopUp = True
                sr.NewScreen = wr.CommandData(c)
                sr.flag = True
                Return True
            ElseIf wr.CommandType(c) = 6 Then
                sr.ClosePopUp = True
                sr.NewScreen = 0
                sr.flag = True
                Return True
            End If
        Next c
        If wr.Flag Then sr.flag = True
        Return False
    End Function

    ''' <summary>
    ''' The commands of a screen built around the map window tMapId: a new screen (3), a pop-up (5)
    ''' or its close (6) end the list; a refresh of the map (4, 12) draws it again. The flag is the
    ''' window's.
    ''' </summary>
    Protected Function MapReturn(ByVal wr As WindowReturnClass, ByVal tMapId As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim c As Integer
        Dim i As Integer

        sr.flag = wr.Flag
        For c = 0 To wr.Counter
            If wr.CommandType(c) = 3 Then
                sr.NewScreen = wr.CommandData(c)
                Return sr
            ElseIf wr.CommandType(c) = 5 Then
                sr.OpenPopUp = True
                sr.NewScreen = wr.CommandData(c)
                Return sr
            ElseIf wr.CommandType(c) = 6 Then
                sr.ClosePopUp = True
                Return sr
            ElseIf wr.CommandType(c) = 4 And wr.CommandData(c) = 12 Then
                i = GetNr(tMapId)
                WindowList(i).DoRefresh()
                WindowFlag(i) = True
                sr.flag = True
            End If
        Next
        Return sr
    End Function

    ''' <summary>
    ''' A click (b 1 left, 2 right) goes to the top window under it, in window coordinates.
    ''' </summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        If b = 2 And Not AllowRightMouse Then Return sr
        i = WindowAt(x, y)
        If i > -1 Then
            wr = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
            If wr.Flag Then WindowFlag(i) = True
            ReadWindowReturn(wr, sr)
        End If
        Return sr
    End Function

    ''' <summary>
    ''' Tracks the minimize and quit zones at the top right, passes the move to the top window under
    ''' the pointer and keeps LastOverlayWindow: a hover look left in another window is cleared.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        Dim overMinimize As Boolean
        Dim overQuit As Boolean

        overMinimize = (x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25)
        overQuit = (x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25)
        If overMinimize <> doMinimize Then
            doMinimize = overMinimize
            sr.flag = True
        End If
        If overQuit <> doQuit Then
            doQuit = overQuit
            sr.flag = True
        End If

        i = WindowAt(x, y)
        If i > -1 Then
            wr = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
            If wr.Flag Then WindowFlag(i) = True
            If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(i) Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                sr.flag = True
            End If
            If wr.Overlay Then LastOverlayWindow = WindowID(i)
            ReadWindowReturn(wr, sr)
        ElseIf LastOverlayWindow > 0 Then
            ClearOverlaySpecificWindow(LastOverlayWindow)
            sr.flag = True
        End If
        Return sr
    End Function

    ''' <summary>
    ''' The button came up (b as Form1 gets it: a MouseButtons value, or 1/2). Every window hears
    ''' it, so a drag that ends outside the window it started in still ends.
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer
        Dim wb As Integer
        Dim wr As WindowReturnClass
        wb = b
        If b = CInt(MouseButtons.Left) Then wb = 1
        If b = CInt(MouseButtons.Right) Then wb = 2
        For i = WindowCounter To 0 Step -1
            wr = WindowList(i).HandleMouseUp(x - WindowX(i), y - WindowY(i), wb)
            If wr.Flag Then WindowFlag(i) = True
            If ReadWindowReturn(wr, sr) Then Return sr
        Next i
        Return sr
    End Function

    ''' <summary>
    ''' A mouse-up that came while Form1 was busy: the windows still learn that the button is up,
    ''' but nothing they answer is acted on.
    ''' </summary>
    Public Sub HandleBLOCKEDMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer)
        HandleMouseUp(x, y, b)
    End Sub

    ''' <summary>
    ''' A key goes to every window, the last added first.
    ''' </summary>
    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        For i = WindowCounter To 0 Step -1
            wr = WindowList(i).HandleKeyPress(nr, False)
            If wr.Flag Then WindowFlag(i) = True
            If ReadWindowReturn(wr, sr) Then Return sr
        Next i
        Return sr
    End Function

    ''' <summary>
    ''' A released key goes to every window, the last added first.
    ''' </summary>
    Public Overridable Function HandleKeyup(ByVal nr As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        For i = WindowCounter To 0 Step -1
            wr = WindowList(i).HandleKeyup(nr)
            If wr.Flag Then WindowFlag(i) = True
            If ReadWindowReturn(wr, sr) Then Return sr
        Next i
        Return sr
    End Function

    ''' <summary>
    ''' Every window gets the tick, the last added first. Commands are read only from a window
    ''' whose tick changed something.
    ''' </summary>
    Public Overridable Function HandleTimer() As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        For i = WindowCounter To 0 Step -1
            wr = WindowList(i).handleTimer()
            If wr.Flag Then
                WindowFlag(i) = True
                If ReadWindowReturn(wr, sr) Then Return sr
            End If
        Next i
        Return sr
    End Function

    ''' <summary>
    ''' Waiting mouse wheel notches go to the top window under the pointer. A True flag tells Form1
    ''' the wheel was used, so it skips HandleTimer for this tick.
    ''' </summary>
    Public Overridable Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        i = WindowAt(x, y)
        If i > -1 Then
            wr = WindowList(i).HandleTimerWheel(x - WindowX(i), y - WindowY(i))
            If wr.Flag Then WindowFlag(i) = True
            ReadWindowReturn(wr, sr)
        End If
        Return sr
    End Function

    ''' <summary>
    ''' Sets EditObj.TipTitle/TipText for the point: first the screen's own mouse regions, then the
    ''' top window under it. The old tip is cleared first unless skipReset is set; a tip already set
    ''' by a subclass with skipReset is kept.
    ''' </summary>
    Public Overridable Sub HandleTooltip(ByVal x As Integer, ByVal y As Integer, Optional ByVal skipReset As Boolean = False)
        Dim i As Integer
        If Not skipReset Then
            Game.EditObj.TipText = ""
            Game.EditObj.TipTitle = ""
            Game.EditObj.TipButton = False
            Game.EditObj.TipColor = 0
        ElseIf Not IsNothing(Game.EditObj.TipText) Then
            If Game.EditObj.TipText.Length > 0 Then Exit Sub
        End If
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width And y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                If MouseData(i) > 0 Then Game.EditObj.TipButton = True
                Game.EditObj.TipTitle = MouseTitle(i)
                Game.EditObj.TipText = MouseText(i)
                Exit Sub
            End If
        Next i
        i = WindowAt(x, y)
        If i > -1 Then
            WindowList(i).HandleToolTip(x - WindowX(i), y - WindowY(i))
        End If
    End Sub

    ''' <summary>
    ''' Composes the frame: background, windows (a flagged window is painted again first), the
    ''' hover marks of the minimize/quit zones and the tooltip. With onlyToolTip the last frame is
    ''' kept and only the tooltip is drawn again.
    ''' </summary>
    Public Overridable Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim g As Graphics
        Dim i As Integer
        Dim bmp As Bitmap

        g = Graphics.FromImage(OwnBitmap)
        If Not IsNothing(TipBackup) Then
            g.CompositingMode = CompositingMode.SourceCopy
            g.DrawImage(TipBackup, TipRect.X, TipRect.Y, TipRect.Width, TipRect.Height)
            g.CompositingMode = CompositingMode.SourceOver
            TipBackup.Dispose()
            TipBackup = Nothing
        End If

        If Not onlyToolTip Then
            g.CompositingMode = CompositingMode.SourceCopy
            DrawSimple(g, OwnBackground, 0, 0)
            g.CompositingMode = CompositingMode.SourceOver
            For i = 0 To WindowCounter
                If WindowFlag(i) Then
                    bmp = WindowList(i).Paint()
                    WindowFlag(i) = False
                Else
                    bmp = WindowList(i).OwnBitmap
                End If
                If Not IsNothing(bmp) Then DrawSimple(g, bmp, WindowX(i), WindowY(i))
            Next i
            If doMinimize Then
                DrawRectangle(g, Game.ScreenWidth - 52, 1, 24, 23, 255, 255, 255, 160, 2)
            End If
            If doQuit Then
                DrawRectangle(g, Game.ScreenWidth - 28, 1, 24, 23, 255, 255, 255, 160, 2)
            End If
        End If

        PaintToolTip(g)
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Draws EditObj.TipTitle/TipText in a dark box below and right of the pointer once Form1 has
    ''' made the tip visible (EditObj.MouseOverVisible), keeping the pixels under it for the next
    ''' frame.
    ''' </summary>
    Private Sub PaintToolTip(ByVal g As Graphics)
        Dim title As String
        Dim text As String
        Dim titleSize As SizeF
        Dim textSize As SizeF
        Dim w As Integer
        Dim h As Integer
        Dim x As Integer
        Dim y As Integer
        Dim bg As Graphics

        If IsNothing(Game.EditObj) Or IsNothing(FormRef) Then Exit Sub
        If Not Game.EditObj.MouseOverVisible Then Exit Sub
        title = Game.EditObj.TipTitle
        text = Game.EditObj.TipText
        If IsNothing(title) Then title = ""
        If IsNothing(text) Then text = ""
        If text.Length = 0 And title.Length = 0 Then Exit Sub
        If IsNothing(Game.BradatroFont3) Or IsNothing(Game.BradatroFont4) Then Exit Sub

        titleSize = New SizeF(0, 0)
        If title.Length > 0 Then titleSize = g.MeasureString(title, Game.BradatroFont3, 400)
        textSize = New SizeF(0, 0)
        If text.Length > 0 Then textSize = g.MeasureString(text, Game.BradatroFont4, 400)
        w = CInt(Math.Max(titleSize.Width, textSize.Width)) + 16
        h = CInt(titleSize.Height + textSize.Height) + 12
        x = FormRef.LastMouseX + 16
        y = FormRef.LastMouseY + 20
        If x + w > OwnBitmap.Width Then x = OwnBitmap.Width - w
        If y + h > OwnBitmap.Height Then y = FormRef.LastMouseY - h - 4
        If x < 0 Then x = 0
        If y < 0 Then y = 0
        If w > OwnBitmap.Width Then w = OwnBitmap.Width
        If h > OwnBitmap.Height Then h = OwnBitmap.Height

        TipRect = New Rectangle(x, y, w, h)
        TipBackup = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        TipBackup.SetResolution(DPIx, DPIy)
        bg = Graphics.FromImage(TipBackup)
        bg.CompositingMode = CompositingMode.SourceCopy
        bg.DrawImage(OwnBitmap, New Rectangle(0, 0, w, h), TipRect, GraphicsUnit.Pixel)
        bg.Dispose()

        DrawBlock(g, x, y, w, h, 20, 20, 20, 230)
        DrawRectangle(g, x, y, w - 1, h - 1, 200, 200, 200, 255, 1)
        If title.Length > 0 Then
            g.DrawString(title, Game.BradatroFont3, New SolidBrush(Color.FromArgb(255, 255, 220, 120)), New RectangleF(x + 8, y + 6, 400, titleSize.Height))
        End If
        If text.Length > 0 Then
            g.DrawString(text, Game.BradatroFont4, Brushes.White, New RectangleF(x + 8, y + 6 + titleSize.Height, 400, textSize.Height + 2))
        End If
    End Sub

    ''' <summary>
    ''' Memory the screen's bitmaps take, in thousands of bytes (32 bits a pixel).
    ''' </summary>
    Public Function GetMemorySize() As Integer
        Dim total As Double
        Dim i As Integer
        total = 0
        If Not IsNothing(OwnBackground) Then total = total + CDbl(OwnBackground.Width) * OwnBackground.Height * 4
        If Not IsNothing(OwnBitmap) Then total = total + CDbl(OwnBitmap.Width) * OwnBitmap.Height * 4
        For i = 0 To WindowCounter
            If Not IsNothing(WindowList(i).OwnBitmap) Then
                total = total + CDbl(WindowList(i).OwnBitmap.Width) * WindowList(i).OwnBitmap.Height * 4
            End If
        Next i
        Return CInt(total / 1000)
    End Function

    ''' <summary>
    ''' Frees the windows and the screen's bitmaps.
    ''' </summary>
    Public Overridable Sub Dispose()
        Dim i As Integer
        For i = 0 To WindowCounter
            If Not IsNothing(WindowList(i)) Then WindowList(i).Dispose()
        Next i
        WindowCounter = -1
        If Not IsNothing(TipBackup) Then
            TipBackup.Dispose()
            TipBackup = Nothing
        End If
        If Not IsNothing(OwnBitmap) Then
            OwnBitmap.Dispose()
            OwnBitmap = Nothing
        End If
        If Not IsNothing(OwnBackground) Then
            OwnBackground.Dispose()
            OwnBackground = Nothing
        End If
        HasOwnBitmap = False
    End Sub
End Class
