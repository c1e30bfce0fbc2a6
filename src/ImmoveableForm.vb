''' <summary>
''' A form the user cannot drag around unless Moveable is True: the system move command (title bar
''' drag, Alt+Space move) is dropped.
''' </summary>
Public Class ImmoveableForm
    Inherits System.Windows.Forms.Form

    Public Moveable As Boolean = False

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_SYSCOMMAND As Integer = &H112
        Const SC_MOVE As Integer = &HF010
        If Moveable = False And m.Msg = WM_SYSCOMMAND Then
            If (m.WParam.ToInt64() And &HFFF0) = SC_MOVE Then Exit Sub
        End If
        MyBase.WndProc(m)
    End Sub
End Class
