''' <summary>
''' The pop-up screen the classic windows ask for (screen 10). It opens the same windows by
''' EditObj.PopupValue as MessagePopUpScreenClass2.
''' </summary>
Public Class MessagePopUpScreenClass
    Inherits MessagePopUpScreenClass2

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref)
    End Sub
End Class
