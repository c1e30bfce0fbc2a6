''' <summary>
''' The pop-up screen the classic windows ask for (screen 10). It opens the same windows by
''' EditObj.PopupValue as MessagePopUpScreenClass2; its question pop-up is FlexMessageWindowClass.
''' </summary>
Public Class MessagePopUpScreenClass
    Inherits MessagePopUpScreenClass2

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref)
    End Sub

    ''' <summary>
    ''' FlexMessageWindowClass, or the paged FlexMessageWindowClass2 where the question, wrapped at
    ''' FlexMessageWindowClass2's 520 pixels, is taller than the three 20-pixel lines
    ''' FlexMessageWindowClass has above its answers.
    ''' </summary>
    Protected Overrides Function QuestionWindow() As WindowClass
        Dim g As Graphics
        Dim h As Single
        g = Graphics.FromImage(OwnBitmap)
        h = g.MeasureString(Game.EditObj.QuestionText, Game.BradatroFont4, 520).Height
        g.Dispose()
        If h > 60 Then Return New FlexMessageWindowClass2(Game)
        Return New FlexMessageWindowClass(Game)
    End Function
End Class
