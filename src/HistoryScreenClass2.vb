''' <summary>
''' The history screen of the new interface (screen 16; HistoryScreenClass is its classic look,
''' screen 6): the map above and the HistoryWindowClass(2) replay panel, 250 pixels high, below it. The
''' panel also lets a single human player watch the AI move, and returns to the play screen or the
''' turn loop when done. Its steps ask for the map to be drawn again (4, 12).
''' </summary>
Public Class HistoryScreenClass2
    Inherits ScreenClass

    Dim WMap As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        Me.New(tGame, tformref, True)
    End Sub

    ''' <summary>
    ''' tNewGfx picks MapWindowClass2 over the classic MapWindowClass. The panel is made before the
    ''' map, as it puts the map in history mode (OrderType 26).
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal tNewGfx As Boolean)
        MyBase.New(tGame, tGame.BACKGROUND1BRADATRO, tformref)
        Dim his As HistoryWindowClass

        If tNewGfx Then
            his = New HistoryWindowClass2(tGame, OwnBackground, 0, Game.ScreenHeight - 250)
            WMap = AddWindow(New MapWindowClass2(tGame, 250, 0, -2), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 250)
        Else
            his = New HistoryWindowClass(tGame, OwnBackground, 0, Game.ScreenHeight - 250)
            WMap = AddWindow(New MapWindowClass(tGame, 250, 0, -2), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 250)
        End If
        AddWindow(his, 0, Game.ScreenHeight - 250, Game.ScreenWidth, 250)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass

        For i = WindowCounter To 0 Step -1
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                wr = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                If wr.Flag Then WindowFlag(i) = True
                Return MapReturn(wr, WMap)
            End If
        Next
        Return New ScreenReturnClass
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        Dim sr As New ScreenReturnClass

        For i = WindowCounter To 0 Step -1
            wr = WindowList(i).HandleKeyPress(nr, False)
            If wr.Flag Then WindowFlag(i) = True
            sr = MapReturn(wr, WMap)
            If sr.NewScreen > 0 Or sr.ClosePopUp Then Return sr
        Next
        sr.flag = True
        Return sr
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        Dim sr As New ScreenReturnClass

        For i = WindowCounter To 0 Step -1
            wr = WindowList(i).handleTimer()
            If wr.Flag Then
                WindowFlag(i) = True
                sr = MapReturn(wr, WMap)
                If sr.NewScreen > 0 Or sr.ClosePopUp Then Return sr
            End If
        Next
        Return sr
    End Function
End Class
