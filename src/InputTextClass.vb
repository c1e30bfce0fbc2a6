''' <summary>
''' A one-line text box. The window passes the keys Form1 collected (EditObj.TextInputString) to
''' Refresh: Chr(8) removes the last character, line breaks are ignored, other characters are
''' added up to tmaxchar (and tmaxsize) characters; tnospace drops spaces. The window marks the box
''' it types into by setting Descript to "select", which draws a red edge and a cursor. tinactive
''' draws the box grey.
''' </summary>
Public Class InputTextClass
    Inherits SubPartClass

    Dim OwnFont As Font
    Dim OwnText As String
    Dim inactive As Boolean
    Dim maxchar As Integer
    Dim noSpace As Boolean
    Dim maxSize As Integer

    Public Sub New(ByVal txt As String, ByVal f As Font, ByVal w As Integer, ByVal h As Integer, ByVal tinactive As Boolean, ByVal tmaxchar As Integer, Optional ByVal tnospace As Boolean = False, Optional ByVal tmaxsize As Integer = 50)
        MyBase.New(w, h)
        OwnFont = f
        inactive = tinactive
        maxchar = tmaxchar
        noSpace = tnospace
        maxSize = tmaxsize
        OwnText = ""
        Refresh(txt)
    End Sub

    Public Overrides Sub Refresh(ByVal s As String)
        Dim i As Integer
        Dim ch As Char
        If IsNothing(s) Then Exit Sub
        For i = 0 To s.Length - 1
            ch = s(i)
            If ch = Chr(8) Then
                If OwnText.Length > 0 Then OwnText = Left(OwnText, OwnText.Length - 1)
            ElseIf ch = vbCr Or ch = vbLf Then
                ' One line only.
            ElseIf noSpace And ch = " "c Then
                ' Dropped.
            ElseIf (maxchar <= 0 Or OwnText.Length < maxchar) And (maxSize <= 0 Or OwnText.Length < maxSize) Then
                OwnText = OwnText & ch
            End If
        Next i
    End Sub

    Public Overrides Function GetText() As String
        Return OwnText
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim shown As String
        Dim col As Color
        Dim ty As Integer
        g = Graphics.FromImage(OwnBitmap)
        If inactive Then
            Clear(g, 80, 80, 80, 255)
            col = Color.LightGray
        Else
            Clear(g, 0, 0, 0, 255)
            col = Color.White
        End If
        DrawRectangle(g, 0, 0, OwnBitmap.Width, OwnBitmap.Height, 200, 200, 200, 200, 2)
        shown = OwnText
        If Descript = "select" Then
            DrawRectangle(g, 2, 2, OwnBitmap.Width - 4, OwnBitmap.Height - 4, 255, 0, 0, 200, 2)
            shown = shown & "|"
        End If
        ' A text wider than the box shows its end, where the typing happens.
        Do While shown.Length > 1 And g.MeasureString(shown, OwnFont).Width > OwnBitmap.Width - 8
            shown = Mid(shown, 2)
        Loop
        ty = CInt((OwnBitmap.Height - g.MeasureString("Ag", OwnFont).Height) / 2)
        If ty < 0 Then ty = 0
        DrawTextColouredBradatro(g, shown, OwnFont, 4, ty, col, False)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
