''' <summary>
''' A TextAreaClass drawn on a sheet of paper (the paper art with a thin dark border) instead of a
''' dark panel, for message text in the classic look. Without a font the Pridania text font is
''' used.
''' </summary>
Public Class PaperAreaClass
    Inherits TextAreaClass

    Public Sub New(ByVal tGame As GameClass, ByVal tWidth As Integer, ByVal tListSize As Integer, ByVal tFont As Font, ByVal tHeader As String, ByVal tHeaderCenter As Boolean, ByVal tText As String, ByVal tColor As Color, ByVal tTop As Integer, ByVal tItemSize As Integer, ByVal tBackBitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, Optional ByVal tNoPanel As Boolean = False, Optional ByVal tNoScrollBar As Boolean = False, Optional ByVal tMargin As Integer = 0, Optional ByVal tCenter As Boolean = False)
        MyBase.New(tGame, tWidth, tListSize, If(IsNothing(tFont), tGame.PridaniaFont3, tFont), tHeader, tHeaderCenter, tText, tColor, tTop, tItemSize, tBackBitmap, bbx, bby, tNoPanel, tNoScrollBar, tMargin, tCenter)
        PaperStyle = True
    End Sub
End Class
