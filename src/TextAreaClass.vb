''' <summary>
''' A text area with one fixed text colour, an optional heading row and a first line to start at:
''' a TextAreaClass2 in that colour (with a shadow when the colour is light). Cards paint it once
''' into their picture and ask HeightUsed to centre it; windows add it as a part that scrolls.
''' tNoPanel leaves out the dark panel under the text, tNoScrollBar the scroll bar, tMargin insets
''' the text further, tCenter centres every line.
''' </summary>
Public Class TextAreaClass
    Inherits TextAreaClass2

    Public Sub New(ByVal tGame As GameClass, ByVal tWidth As Integer, ByVal tListSize As Integer, ByVal tFont As Font, ByVal tHeader As String, ByVal tHeaderCenter As Boolean, ByVal tText As String, ByVal tColor As Color, ByVal tTop As Integer, ByVal tItemSize As Integer, ByVal tBackBitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, Optional ByVal tNoPanel As Boolean = False, Optional ByVal tNoScrollBar As Boolean = False, Optional ByVal tMargin As Integer = 0, Optional ByVal tCenter As Boolean = False)
        MyBase.New(tGame, tWidth, tListSize, tFont, tText, tItemSize, tBackBitmap, bbx, bby, tNoScrollBar, tNoPanel, 0, tCenter, tColor.R, tColor.G, tColor.B, Math.Max(1, CInt(tColor.A)), tColor.GetBrightness() > 0.5, True)
        If IsNothing(tHeader) Then tHeader = ""
        Header = tHeader
        HeaderCenter = tHeaderCenter
        Margin = tMargin
        ' Heading and margin change the room the text has, so it is laid out again.
        If Header.Length > 0 Or Margin <> 0 Then MakeLines()
        TopItem = tTop
    End Sub
End Class
