Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Base of every widget a window holds (buttons, lists, text areas, sliders, map parts ...). A part
''' draws itself into its own bitmap; the window copies that bitmap to the part's place. Coordinates
''' passed to a part are relative to its top left corner. A subclass calls MyBase.New(width, height)
''' first and overrides what it needs: Paint (and PaintOverlay for a hover look), Click,
''' MouseMove, HandleMouseUp, HandleTimerWheel, HandleToolTip, DescriptInfo ...
''' </summary>
Public Class SubPartClass
    ''' <summary>
    ''' The part's picture, premultiplied 32-bit ARGB at the game's DPI.
    ''' </summary>
    Public OwnBitmap As Bitmap
    ''' <summary>
    ''' Tooltip text. A window shows it when the mouse rests on the part and it is not empty.
    ''' </summary>
    Public Descript As String
    ''' <summary>
    ''' True while the part holds the mouse (a scroll bar or slider drag). The window then sends
    ''' mouse moves and the mouse-up to this part even when the pointer has left it.
    ''' </summary>
    Public Scroller As Boolean
    ''' <summary>
    ''' True for parts that want MouseMove calls while the pointer is over them.
    ''' </summary>
    Public MouseOver As Boolean

    ''' <summary>
    ''' Mouse regions inside the part (tooltips and clickable spots), in part coordinates. Index of
    ''' the last one, -1 when there is none.
    ''' </summary>
    Public MouseCounter As Integer
    Public MouseRect() As Rectangle
    Public MouseTitle() As String
    Public MouseText() As String
    Public MouseData() As Integer
    Public MouseType() As Integer
    Public MouseSL() As SimpleStringList

    Public Sub New(ByVal tWidth As Integer, ByVal tHeight As Integer)
        Descript = ""
        MouseCounter = -1
        ReDim MouseRect(0)
        ReDim MouseTitle(0)
        ReDim MouseText(0)
        ReDim MouseData(0)
        ReDim MouseType(0)
        ReDim MouseSL(0)
        Resize(tWidth, tHeight)
    End Sub

    ''' <summary>
    ''' Replaces OwnBitmap by an empty (transparent) one of the new size. A size below 1 becomes 1.
    ''' </summary>
    Public Sub Resize(ByVal tWidth As Integer, ByVal tHeight As Integer)
        If tWidth < 1 Then tWidth = 1
        If tHeight < 1 Then tHeight = 1
        If Not IsNothing(OwnBitmap) Then
            OwnBitmap.Dispose()
            OwnBitmap = Nothing
        End If
        OwnBitmap = New Bitmap(tWidth, tHeight, PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DPIx, DPIy)
    End Sub

    ''' <summary>
    ''' Wipes OwnBitmap to transparent.
    ''' </summary>
    Public Sub Clear()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Fills all of g with one colour, alpha included (the pixels are replaced, not blended).
    ''' </summary>
    Public Sub Clear(ByVal g As Graphics, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer)
        DrawMod.Clear(g, r, gg, b, a)
    End Sub

    Public Sub AddMouse(ByVal trect As Rectangle, ByVal ttitle As String, Optional ByVal ttext As String = "", Optional ByVal tdata As Integer = -1, Optional ByVal ttype As Integer = 0, Optional ByVal tsl As SimpleStringList = Nothing)
        MouseCounter = MouseCounter + 1
        ReDim Preserve MouseRect(MouseCounter)
        ReDim Preserve MouseTitle(MouseCounter)
        ReDim Preserve MouseText(MouseCounter)
        ReDim Preserve MouseData(MouseCounter)
        ReDim Preserve MouseType(MouseCounter)
        ReDim Preserve MouseSL(MouseCounter)
        MouseRect(MouseCounter) = trect
        MouseTitle(MouseCounter) = ttitle
        MouseText(MouseCounter) = ttext
        MouseData(MouseCounter) = tdata
        MouseType(MouseCounter) = ttype
        MouseSL(MouseCounter) = tsl
    End Sub

    Public Sub ClearMouse()
        MouseCounter = -1
        ReDim MouseRect(0)
        ReDim MouseTitle(0)
        ReDim MouseText(0)
        ReDim MouseData(0)
        ReDim MouseType(0)
        ReDim MouseSL(0)
    End Sub

    ''' <summary>
    ''' Draws the part into OwnBitmap and returns it. The base part has nothing of its own to draw.
    ''' </summary>
    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' The hover look, drawn when the window was told (AddSubPart's last argument above 0) to
    ''' highlight the part under the mouse. Without a hover look of its own a part paints normally.
    ''' </summary>
    Public Overridable Function PaintOverlay() As Bitmap
        Return Paint()
    End Function

    ''' <summary>
    ''' A click at (x, y) in part coordinates with button b (1 left, 2 right). The result is the
    ''' part's own answer (a list gives the chosen item's data); 0 means the click changed nothing.
    ''' </summary>
    Public Overridable Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Pointer movement over the part (or anywhere while Scroller is set). True asks the window to
    ''' repaint the part.
    ''' </summary>
    Public Overridable Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Pointer movement passed on by a host that drives the part directly.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return MouseMove(x, y)
    End Function

    ''' <summary>
    ''' The button came up. Ends a drag: 1 when one was going on (the part must be repainted), -1
    ''' when there was none.
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        If Scroller Then
            Scroller = False
            Return 1
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Mouse wheel notches waiting in EditObj.MouseWheel while the pointer is over the part. A part
    ''' that scrolls consumes them and returns True; the base part does not scroll.
    ''' </summary>
    Public Overridable Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer, ByRef tWindow As WindowClass) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Sets the tooltip from the part's mouse region under (x, y), if any.
    ''' </summary>
    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim i As Integer
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > 0 Then TGame.EditObj.TipButton = True
                    TGame.EditObj.TipTitle = MouseTitle(i)
                    TGame.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Called before a window reads Descript for the point (x, y), so parts whose tooltip depends
    ''' on the spot (a list row, a map hex) can set it. A plain part keeps the Descript it was given.
    ''' </summary>
    Public Overridable Sub DescriptInfo(ByVal x As Integer, ByVal y As Integer)
    End Sub

    ''' <summary>
    ''' New text for a text part (typed characters for an input box). A part without text ignores
    ''' it.
    ''' </summary>
    Public Overridable Sub Refresh(ByVal s As String)
    End Sub

    ''' <summary>
    ''' New content and selection for a list part. A part without a list ignores it.
    ''' </summary>
    Public Overridable Sub Refresh(ByVal tListObj As ATListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
    End Sub

    Public Overridable Function GetText() As String
        Return ""
    End Function

    ''' <summary>
    ''' The data value of the selected item, -1 when nothing is selected.
    ''' </summary>
    Public Overridable Function GetSelect() As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Height in pixels the content takes.
    ''' </summary>
    Public Overridable Function HeightUsed() As Integer
        Return OwnBitmap.Height
    End Function

    ''' <summary>
    ''' Scrolls one step up. A part that does not scroll ignores it.
    ''' </summary>
    Public Overridable Sub ShiftUp()
    End Sub

    ''' <summary>
    ''' Scrolls one step down. A part that does not scroll ignores it.
    ''' </summary>
    Public Overridable Sub ShiftDown()
    End Sub

    ''' <summary>
    ''' Releases what a subclass made besides OwnBitmap (its background copies ...). The window
    ''' calls it when the part is removed and then disposes OwnBitmap itself.
    ''' </summary>
    Public Overridable Sub SubDispose()
    End Sub
End Class
