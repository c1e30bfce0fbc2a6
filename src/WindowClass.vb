Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Base of every window (panel or pop-up) a screen holds. A window draws into OwnBitmap, keeps its
''' widgets (sub-parts) with their places, and answers input with a WindowReturnClass. Coordinates
''' passed to a window are relative to its top left corner. Sub-parts are known by the id
''' AddSubPart returns (ids start at 1, so 0 can mean "none"); SubpartNr turns an id into the
''' index into the SubPart arrays, which shift when a part is removed.
''' </summary>
Public Class WindowClass
    Public Const VK_ESCAPE As Integer = 27
    Public Const VK_LEFT As Integer = 37
    Public Const VK_UP As Integer = 38
    Public Const VK_RIGHT As Integer = 39
    Public Const VK_DOWN As Integer = 40

    ''' <summary>
    ''' Command codes a pop-up window returns. ReturnToMainWindow closes the pop-up (type 6).
    ''' </summary>
    Public Enum eFunctionCode
        ReturnToMainWindow = 6
    End Enum

    ''' <summary>
    ''' Command types for screens that fade between windows. FadeIntoNewWindow goes to the screen
    ''' in the command data (type 3); HideWindow and UnHideWindow name a window of the host.
    ''' </summary>
    Public Class WindowCommandClass
        Public Enum CommandType
            FadeIntoNewWindow = 3
            HideWindow = 7
            UnHideWindow = 8
        End Enum
    End Class

    ''' <summary>
    ''' Targets of the history window. The goto values are screen numbers for command type 3 (3 the
    ''' classic play screen, 11 the new play screen, 13 the turn hand-over loop); outofhistoryscreen
    ''' is a refresh code for type 4 asking the host to redraw its map (12).
    ''' </summary>
    Public Class ShadowEmpireMainClass
        Public Enum CommandType
            gotoMainScreen = 3
            GotoFormationScreen = 11
            outofhistoryscreen = 12
            GotoDiplomatieScreen = 13
        End Enum
    End Class

    Public game As GameClass
    Public formref As Form1

    ''' <summary>
    ''' The window's picture, premultiplied 32-bit ARGB.
    ''' </summary>
    Public OwnBitmap As Bitmap
    ''' <summary>
    ''' A copy of OwnBitmap a subclass takes after drawing its background and frame. When set, a
    ''' repainted part first gets its rectangle restored from it.
    ''' </summary>
    Public BackBitmap As Bitmap
    ''' <summary>
    ''' Set by map windows: they draw into their map part themselves (Paint, PaintCoordinate, the
    ''' shifts), so Paint copies every part as it stands, then draws a thin dark frame around the
    ''' window.
    ''' </summary>
    Public mapframe As Boolean
    ''' <summary>
    ''' Set by windows drawn in the new (Bradatro) style, for hosts that treat them differently.
    ''' </summary>
    Public NewGfx As Boolean

    ''' <summary>
    ''' The parts (SubPartClass or a subclass; typed Object so subclass members can be reached),
    ''' their place, id and redraw flag. Index of the last one, -1 when there is none.
    ''' </summary>
    Public SubPartList() As Object
    Public SubPartX() As Integer
    Public SubPartY() As Integer
    Public SubPartW() As Integer
    Public SubPartH() As Integer
    Public SubPartID() As Integer
    Public SubPartFlag() As Boolean
    Public SubPartCounter As Integer
    Private SubPartOverlay() As Integer
    Private SubPartIdCounter As Integer
    ''' <summary>
    ''' Id of the part drawn in its hover look, 0 when none.
    ''' </summary>
    Private OverlayPartId As Integer
    ''' <summary>
    ''' The piece of the screen background given to New; NewBackGroundAndClearAll starts from it.
    ''' </summary>
    Private ScreenBackPiece As Bitmap

    ''' <summary>
    ''' Tooltip regions in window coordinates. MouseData above 0 marks a clickable region.
    ''' </summary>
    Public MouseCounter As Integer
    Public MouseRect() As Rectangle
    Public MouseTitle() As String
    Public MouseText() As String
    Public MouseData() As Integer
    Public MouseData2() As Integer

    ''' <summary>
    ''' tBackSprite (a BitmapStore id, -1 none) is tiled, or stretched when tStretchBack is set,
    ''' over the first OwnBitmap. With tBackBitmap the area (bbx, bby) of that bitmap (the screen's
    ''' background) is copied in first. tFrameNr, tLayer, tOpaque, tTitle, tFlagged and tMapMode are
    ''' accepted for the callers' argument lists and do not change the base window.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tWidth As Integer, ByVal tHeight As Integer, Optional ByVal tFrameNr As Integer = -1, Optional ByVal tBackSprite As Integer = -1, Optional ByVal tStretchBack As Boolean = False, Optional ByVal tLayer As Integer = 0, Optional ByVal tOpaque As Boolean = True, Optional ByVal tTitle As String = "", Optional ByVal tFlagged As Boolean = True, Optional ByRef tBackBitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tMapMode As Boolean = False)
        Dim g As Graphics

        game = tGame
        If Not IsNothing(tGame) Then formref = tGame.FormRef
        SubPartCounter = -1
        ReDim SubPartList(0)
        ReDim SubPartX(0)
        ReDim SubPartY(0)
        ReDim SubPartW(0)
        ReDim SubPartH(0)
        ReDim SubPartID(0)
        ReDim SubPartFlag(0)
        ReDim SubPartOverlay(0)
        ClearMouse()

        If tWidth < 1 Then tWidth = 1
        If tHeight < 1 Then tHeight = 1
        If Not IsNothing(tBackBitmap) Then
            ScreenBackPiece = New Bitmap(tWidth, tHeight, PixelFormat.Format32bppPArgb)
            ScreenBackPiece.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(ScreenBackPiece)
            g.CompositingMode = CompositingMode.SourceCopy
            g.DrawImage(tBackBitmap, New Rectangle(0, 0, tWidth, tHeight), New Rectangle(Math.Max(0, bbx), Math.Max(0, bby), tWidth, tHeight), GraphicsUnit.Pixel)
            g.Dispose()
        End If
        MakeBackground(tWidth, tHeight, tBackSprite, tStretchBack)
    End Sub

    ''' <summary>
    ''' A new, empty OwnBitmap: the screen background piece (if any), then the sprite.
    ''' </summary>
    Private Sub MakeBackground(ByVal tWidth As Integer, ByVal tHeight As Integer, ByVal tBackSprite As Integer, ByVal tStretch As Boolean)
        Dim g As Graphics
        If Not IsNothing(OwnBitmap) Then
            OwnBitmap.Dispose()
            OwnBitmap = Nothing
        End If
        OwnBitmap = New Bitmap(tWidth, tHeight, PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DPIx, DPIy)
        g = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        If Not IsNothing(ScreenBackPiece) Then
            DrawSimple(g, ScreenBackPiece, 0, 0)
        End If
        If tBackSprite > -1 Then
            If tStretch Then
                DrawScaled(g, BitmapStore.GetBitmap(tBackSprite), 0, 0, tWidth, tHeight)
            Else
                DrawRepeatingBackground(g, tBackSprite, 0, 0, tWidth, tHeight)
            End If
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Starts the window's picture again: a new OwnBitmap of the given size with the background
    ''' sprite (-1 none) tiled over it, no mouse regions and no hover look. The parts stay and are
    ''' all flagged, so the next Paint draws them on the new background.
    ''' </summary>
    Public Sub NewBackGroundAndClearAll(ByVal tWidth As Integer, ByVal tHeight As Integer, Optional ByVal tBackSprite As Integer = -1)
        Dim i As Integer
        If tWidth < 1 Then tWidth = 1
        If tHeight < 1 Then tHeight = 1
        MakeBackground(tWidth, tHeight, tBackSprite, False)
        ClearMouse()
        OverlayPartId = 0
        For i = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next i
    End Sub

    ''' <summary>
    ''' Adds a part at (x, y) with size (w, h) and returns its id. With tOverlay above 0 the part
    ''' is drawn in its hover look (PaintOverlay) while the mouse is over it. The part is flagged,
    ''' so the next Paint draws it.
    ''' </summary>
    Public Function AddSubPart(ByVal tPart As Object, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal tOverlay As Integer = 0) As Integer
        SubPartCounter = SubPartCounter + 1
        SubPartIdCounter = SubPartIdCounter + 1
        ReDim Preserve SubPartList(SubPartCounter)
        ReDim Preserve SubPartX(SubPartCounter)
        ReDim Preserve SubPartY(SubPartCounter)
        ReDim Preserve SubPartW(SubPartCounter)
        ReDim Preserve SubPartH(SubPartCounter)
        ReDim Preserve SubPartID(SubPartCounter)
        ReDim Preserve SubPartFlag(SubPartCounter)
        ReDim Preserve SubPartOverlay(SubPartCounter)
        SubPartList(SubPartCounter) = tPart
        SubPartX(SubPartCounter) = x
        SubPartY(SubPartCounter) = y
        SubPartW(SubPartCounter) = w
        SubPartH(SubPartCounter) = h
        SubPartID(SubPartCounter) = SubPartIdCounter
        SubPartFlag(SubPartCounter) = True
        SubPartOverlay(SubPartCounter) = tOverlay
        Return SubPartIdCounter
    End Function

    ''' <summary>
    ''' Removes the part with this id (an unknown id does nothing), frees it and restores its
    ''' rectangle from BackBitmap when there is one.
    ''' </summary>
    Public Sub RemoveSubPart(ByVal tId As Integer)
        Dim nr As Integer
        Dim i As Integer
        nr = -1
        For i = 0 To SubPartCounter
            If SubPartID(i) = tId Then
                nr = i
                Exit For
            End If
        Next i
        If nr = -1 Then Exit Sub

        RestoreBack(nr)
        FreePart(nr)
        If OverlayPartId = tId Then OverlayPartId = 0

        For i = nr To SubPartCounter - 1
            SubPartList(i) = SubPartList(i + 1)
            SubPartX(i) = SubPartX(i + 1)
            SubPartY(i) = SubPartY(i + 1)
            SubPartW(i) = SubPartW(i + 1)
            SubPartH(i) = SubPartH(i + 1)
            SubPartID(i) = SubPartID(i + 1)
            SubPartFlag(i) = SubPartFlag(i + 1)
            SubPartOverlay(i) = SubPartOverlay(i + 1)
        Next i
        SubPartCounter = SubPartCounter - 1
        If SubPartCounter > -1 Then
            ReDim Preserve SubPartList(SubPartCounter)
            ReDim Preserve SubPartX(SubPartCounter)
            ReDim Preserve SubPartY(SubPartCounter)
            ReDim Preserve SubPartW(SubPartCounter)
            ReDim Preserve SubPartH(SubPartCounter)
            ReDim Preserve SubPartID(SubPartCounter)
            ReDim Preserve SubPartFlag(SubPartCounter)
            ReDim Preserve SubPartOverlay(SubPartCounter)
        Else
            SubPartList(0) = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Removes every part (each is freed) and drops BackBitmap, for a window that builds all its
    ''' parts again on a new background (NewBackGroundAndClearAll).
    ''' </summary>
    Public Sub RemoveAllSubParts()
        Dim i As Integer
        For i = 0 To SubPartCounter
            FreePart(i)
        Next i
        SubPartCounter = -1
        OverlayPartId = 0
        If Not IsNothing(BackBitmap) Then
            BackBitmap.Dispose()
            BackBitmap = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Frees what part nr holds: its own extras (SubDispose), then its bitmap.
    ''' </summary>
    Private Sub FreePart(ByVal nr As Integer)
        Dim part As SubPartClass
        part = SubPartList(nr)
        If Not IsNothing(part) Then
            part.SubDispose()
            If Not IsNothing(part.OwnBitmap) Then
                part.OwnBitmap.Dispose()
                part.OwnBitmap = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' The index of the part with this id. An id that is not there gives 0.
    ''' </summary>
    Public Function SubpartNr(ByVal tId As Integer) As Integer
        Dim i As Integer
        For i = 0 To SubPartCounter
            If SubPartID(i) = tId Then Return i
        Next i
        Return 0
    End Function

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
    ''' Marks every part for redrawing at the next Paint.
    ''' </summary>
    Public Sub FlagAll()
        Dim i As Integer
        For i = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next i
    End Sub

    ''' <summary>
    ''' Copies the part's current bitmap to its place without painting the part again (for a part
    ''' the window has just drawn into itself, such as a map that repainted one hex).
    ''' </summary>
    Public Sub PaintCurrentBitmap(ByVal tId As Integer)
        Dim i As Integer
        Dim g As Graphics
        Dim part As SubPartClass
        For i = 0 To SubPartCounter
            If SubPartID(i) = tId Then
                part = SubPartList(i)
                RestoreBack(i)
                g = Graphics.FromImage(OwnBitmap)
                DrawSimple(g, part.OwnBitmap, SubPartX(i), SubPartY(i))
                g.Dispose()
                SubPartFlag(i) = False
                Exit Sub
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Puts the BackBitmap pixels back under part nr (nothing without a BackBitmap).
    ''' </summary>
    Private Sub RestoreBack(ByVal nr As Integer)
        Dim g As Graphics
        Dim r As Rectangle
        If IsNothing(BackBitmap) Then Exit Sub
        r = New Rectangle(SubPartX(nr), SubPartY(nr), SubPartW(nr), SubPartH(nr))
        g = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = CompositingMode.SourceCopy
        g.DrawImage(BackBitmap, r, r, GraphicsUnit.Pixel)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Draws part nr (its normal look, or the hover look when asked) at its place.
    ''' </summary>
    Private Sub DrawPart(ByVal nr As Integer, ByVal tOverlayLook As Boolean)
        Dim g As Graphics
        Dim part As SubPartClass
        Dim bmp As Bitmap
        part = SubPartList(nr)
        If IsNothing(part) Then Exit Sub
        If tOverlayLook Then
            bmp = part.PaintOverlay()
        Else
            bmp = part.Paint()
        End If
        RestoreBack(nr)
        If Not IsNothing(bmp) Then
            g = Graphics.FromImage(OwnBitmap)
            DrawSimple(g, bmp, SubPartX(nr), SubPartY(nr))
            g.Dispose()
        End If
        SubPartFlag(nr) = False
    End Sub

    ''' <summary>
    ''' Brings OwnBitmap up to date: every flagged part is painted again and copied to its place
    ''' (in a map window every other part is copied as it stands), the part under the mouse in its
    ''' hover look (PaintOverlay).
    ''' </summary>
    Public Overridable Function Paint() As Bitmap
        Dim i As Integer
        Dim g As Graphics
        For i = 0 To SubPartCounter
            If SubPartFlag(i) And Not (OverlayPartId > 0 And SubPartID(i) = OverlayPartId) Then
                DrawPart(i, False)
            ElseIf mapframe Then
                PaintCurrentBitmap(SubPartID(i))
            End If
        Next i
        If OverlayPartId > 0 Then
            If SubPartFlag(SubpartNr(OverlayPartId)) Then PaintOverlay()
        End If
        If mapframe Then
            g = Graphics.FromImage(OwnBitmap)
            DrawRectangle(g, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1, 0, 0, 0, 255, 2)
            g.Dispose()
        End If
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Draws the part under the mouse in its hover look and returns OwnBitmap.
    ''' </summary>
    Public Overridable Function PaintOverlay() As Bitmap
        If OverlayPartId > 0 Then
            DrawPart(SubpartNr(OverlayPartId), True)
        End If
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' The mouse left the window: the hovered part gets its normal look back at the next Paint.
    ''' </summary>
    Public Sub ClearOverlay()
        If OverlayPartId > 0 Then
            SubPartFlag(SubpartNr(OverlayPartId)) = True
            OverlayPartId = 0
        End If
    End Sub

    ''' <summary>
    ''' Asked by the screen when game data shown in the window has changed. The base window
    ''' repaints its parts.
    ''' </summary>
    Public Overridable Sub DoRefresh()
        FlagAll()
    End Sub

    ''' <summary>
    ''' Index of the first part whose inside holds (x, y), -1 when none.
    ''' </summary>
    Private Function PartAt(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Return i
            End If
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Passes the click to the part under the mouse, which is then redrawn. A subclass overrides
    ''' this to act on its parts (it compares SubPartID(i) with the ids it keeps).
    ''' </summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim part As SubPartClass
        i = PartAt(x, y)
        If i > -1 Then
            part = SubPartList(i)
            part.Click(x - SubPartX(i), y - SubPartY(i), b)
            SubPartFlag(i) = True
            wr.SetFlag(True)
        End If
        Return wr
    End Function

    ''' <summary>
    ''' Mouse moves go to the part under the mouse when it wants them (MouseOver) and to a part
    ''' that holds the mouse (Scroller). The part under the mouse that was added with an overlay
    ''' value gets its hover look; Overlay in the result tells the screen one is shown.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim hit As Integer
        Dim newOverlay As Integer
        Dim part As SubPartClass
        hit = PartAt(x, y)
        For i = 0 To SubPartCounter
            part = SubPartList(i)
            If Not IsNothing(part) Then
                If part.Scroller Or (i = hit And part.MouseOver) Then
                    If part.MouseMove(x - SubPartX(i), y - SubPartY(i)) Then
                        SubPartFlag(i) = True
                        wr.SetFlag(True)
                    End If
                End If
            End If
        Next i

        newOverlay = 0
        If hit > -1 Then
            If SubPartOverlay(hit) > 0 Then newOverlay = SubPartID(hit)
        End If
        If newOverlay <> OverlayPartId Then
            ClearOverlay()
            OverlayPartId = newOverlay
            If newOverlay > 0 Then SubPartFlag(hit) = True
            wr.SetFlag(True)
        End If
        If OverlayPartId > 0 Then wr.SetOverlay(True)
        Return wr
    End Function

    ''' <summary>
    ''' The button came up: a part holding the mouse, or the part under it, is told and redrawn
    ''' when it reports something (a result above -1).
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim hit As Integer
        Dim part As SubPartClass
        hit = PartAt(x, y)
        For i = 0 To SubPartCounter
            part = SubPartList(i)
            If Not IsNothing(part) Then
                If part.Scroller Or i = hit Then
                    If part.HandleMouseUp(x - SubPartX(i), y - SubPartY(i)) > -1 Then
                        SubPartFlag(i) = True
                        wr.SetFlag(True)
                    End If
                End If
            End If
        Next i
        Return wr
    End Function

    ''' <summary>
    ''' Wheel notches waiting in EditObj.MouseWheel go to the part under the mouse; when it scrolls
    ''' it is redrawn.
    ''' </summary>
    Public Overridable Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim part As SubPartClass
        If game.EditObj.MouseWheel = 0 Then Return wr
        i = PartAt(x, y)
        If i > -1 Then
            part = SubPartList(i)
            If part.HandleTimerWheel(x - SubPartX(i), y - SubPartY(i), Me) Then
                SubPartFlag(i) = True
                wr.SetFlag(True)
            End If
        End If
        Return wr
    End Function

    ''' <summary>
    ''' A key went down. The base window has no keys of its own.
    ''' </summary>
    Public Overridable Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' A key came up. The base window has no keys of its own.
    ''' </summary>
    Public Overridable Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' A timer tick. The base window has nothing that changes with time.
    ''' </summary>
    Public Overridable Function handleTimer() As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' Sets EditObj.TipTitle/TipText for the point: a part with a Descript first (after
    ''' DescriptInfo), else the first mouse region holding it (TipButton for MouseData above 0).
    ''' </summary>
    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim i As Integer
        Dim part As SubPartClass
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                part = SubPartList(i)
                part.DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                If part.Descript > "" Then
                    game.EditObj.TipButton = True
                    game.EditObj.TipTitle = ""
                    game.EditObj.TipText = part.Descript
                    Exit Sub
                End If
            End If
        Next i
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width And y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                If MouseData(i) > 0 Then game.EditObj.TipButton = True
                game.EditObj.TipTitle = MouseTitle(i)
                game.EditObj.TipText = MouseText(i)
                Exit Sub
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Frees the parts and the window's bitmaps.
    ''' </summary>
    Public Overridable Sub Dispose()
        RemoveAllSubParts()
        If Not IsNothing(ScreenBackPiece) Then
            ScreenBackPiece.Dispose()
            ScreenBackPiece = Nothing
        End If
        If Not IsNothing(OwnBitmap) Then
            OwnBitmap.Dispose()
            OwnBitmap = Nothing
        End If
    End Sub
End Class
