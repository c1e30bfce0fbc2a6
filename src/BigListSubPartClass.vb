''' <summary>
''' A list with tall rows: tlistsize rows of 40 pixels, each showing an item whose name has the form
''' "title#text#cost" as the title with the cost at its right and the text on the line below. It
''' selects, scrolls and answers clicks like ListSubPartClass; the tooltip of a row is its full
''' title and text.
''' </summary>
Public Class BigListSubPartClass
    Inherits ListSubPartClass

    Public Sub New(ByVal tListobj As ListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByVal tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tBradatro As Boolean = True)
        ' The base shows its list size plus one rows, so it is given one less.
        MyBase.New(tListobj, Math.Max(1, tlistsize) - 1, twidth, tlistselect, tgame, systemfont, tHeader, tHeaderCenter, tHighlight, tTop, tShowPair, tValueWidth, tdotopandbottom, tbackbitmap, bbx, bby, tBradatro, Nothing, 40, False, False)
    End Sub

    Protected Overrides Sub DrawItem(ByVal g As Graphics, ByVal nr As Integer, ByVal y As Integer, ByVal rowWidth As Integer, ByVal col As Color, ByVal shade As Color)
        Dim parts() As String
        Dim title As String
        Dim text As String
        Dim cost As String
        Dim tsize As SizeF
        Dim costWidth As Integer
        Dim oldClip As Region

        parts = ListObj.ListName(nr).Split("#"c)
        title = parts(0)
        text = ""
        cost = ""
        If parts.GetUpperBound(0) >= 1 Then text = parts(1).Replace(vbCrLf, " ").Replace(vbLf, " ")
        If parts.GetUpperBound(0) >= 2 Then cost = parts(2)

        costWidth = 0
        If cost.Length > 0 Then
            tsize = g.MeasureString(cost, OwnFont)
            costWidth = CInt(tsize.Width) + 8
            DrawRowText(g, cost, CInt(rowWidth - tsize.Width - 4), y + 3, col, shade)
        End If
        oldClip = g.Clip
        g.SetClip(New Rectangle(4, y, Math.Max(1, rowWidth - 8 - costWidth), ItemSize), Drawing2D.CombineMode.Intersect)
        DrawRowText(g, title, 4, y + 3, col, shade)
        g.Clip = oldClip
        g.SetClip(New Rectangle(4, y, Math.Max(1, rowWidth - 8), ItemSize), Drawing2D.CombineMode.Intersect)
        If Bradatro Then
            DrawTextColouredBradatro(g, text, game.BradatroFont5, 4, y + 22, Color.FromArgb(255, 200, 200, 200), False)
        Else
            DrawTextPridania2(g, text, game.PridaniaFont3, 4, y + 22, game.PridaniaColor2, game.PridaniaColor2Shade)
        End If
        g.Clip = oldClip
        drawLine(g, 2, y + ItemSize - 1, rowWidth - 2, y + ItemSize - 1, 255, 255, 255, 40)
    End Sub

    ''' <summary>
    ''' The tooltip of the row under the mouse: the item's title and full text.
    ''' </summary>
    Public Overrides Sub DescriptInfo(ByVal x As Integer, ByVal y As Integer)
        Dim nr As Integer
        Dim parts() As String
        Descript = ""
        If x >= Width - ScrollBarWidth() Then Exit Sub
        nr = TopItem + CInt(Int(y / ItemSize)) - HeadRows
        If nr < 0 Or nr > ListObj.ListCount Or y < HeadRows * ItemSize Then Exit Sub
        parts = ListObj.ListName(nr).Split("#"c)
        Descript = parts(0)
        If parts.GetUpperBound(0) >= 1 Then Descript = Descript & vbCrLf & parts(1)
    End Sub
End Class
