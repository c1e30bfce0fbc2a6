''' <summary>
''' The new HQ panel of the classic play screen (code 59): NewUnitWindowClass raising an HQ, for
''' RuleVar(47) political points; NewUnit gives it an officer from the pool when the rules ask for
''' one.
''' </summary>
Public Class NewUnit2WindowClass
    Inherits NewUnitWindowClass

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, tBackBitmap, bx, by)
        MakeHQ = True
        View()
    End Sub
End Class
