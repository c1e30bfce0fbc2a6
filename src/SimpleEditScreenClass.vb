''' <summary>
''' The simple editor (screen 17), opened from the scenario set-up: the options bar
''' (SimpleEditOptionsWindowClass, 50 pixels high) over the dashboard (SimpleEditDashboardWindowClass).
''' The windows swap the panel below the bar by their commands, as on the other simple editor screens
''' (18 to 21): 1 removes a slot (3 or 4 the middle panel, 5 the lower map, 13 the bar), 2 adds a
''' window (94 bar, 95 dashboard, 100 regimes, 101 tables, 96 libraries, 98 map settings and 99 units
''' over the lower map 12), 4 refreshes one (94 bar, 20 or 69 middle panel, 12 lower map).
''' </summary>
Public Class SimpleEditScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Window ids from AddWindow, -1 for a removed window.
    ''' </summary>
    Dim WEditMenu As Integer
    Dim Wmiddle As Integer
    Dim wdown As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)
        AllowRightMouse = True
        wdown = -1
        Game.EditObj.SimpleEditWindow = 95
        WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(tgame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
        Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(tgame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
    End Sub

    ''' <summary>
    ''' The minimize and quit zones at the top right (quitting drops the scenario for the start
    ''' screen), then the window under the click.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer

        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit the editor?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                sr.NewScreen = 12
                If Game.ModIntroType = 0 Then sr.NewScreen = 1
                Return sr
            End If
        End If
        For i = WindowCounter To 0 Step -1
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                Return Commands(i, WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b))
            End If
        Next
        Return sr
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer

        For i = WindowCounter To 0 Step -1
            sr = Commands(i, WindowList(i).HandleKeyPress(nr, False))
            If sr.NewScreen > 0 Or sr.ClosePopUp Then Return sr
        Next
        sr.flag = True
        Return sr
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim wr As WindowReturnClass
        Dim i As Integer

        For i = WindowCounter To 0 Step -1
            wr = WindowList(i).handleTimer()
            If wr.Flag Then
                sr = Commands(i, wr)
                If sr.NewScreen > 0 Or sr.ClosePopUp Then Return sr
            End If
        Next
        Return sr
    End Function

    ''' <summary>
    ''' Carries out the commands of window nr. A new screen (3), a pop-up (5) or its close (6) end
    ''' the list; the window list may change on the way.
    ''' </summary>
    Private Function Commands(ByVal nr As Integer, ByVal wr As WindowReturnClass) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim c As Integer
        Dim d As Integer

        If wr.Flag Then WindowFlag(nr) = True
        sr.flag = wr.Flag
        For c = 0 To wr.Counter
            d = wr.CommandData(c)
            Select Case wr.CommandType(c)
                Case 3
                    sr.NewScreen = d
                    Return sr
                Case 5
                    sr.OpenPopUp = True
                    sr.NewScreen = d
                    Return sr
                Case 6
                    sr.ClosePopUp = True
                    Return sr
                Case 1
                    If (d = 3 Or d = 4) And Wmiddle > -1 Then
                        RemoveWindow(Wmiddle)
                        Wmiddle = -1
                    End If
                    If d = 5 And wdown > -1 Then
                        RemoveWindow(wdown)
                        wdown = -1
                    End If
                    If d = 13 And WEditMenu > -1 Then
                        RemoveWindow(WEditMenu)
                        WEditMenu = -1
                    End If
                Case 2
                    If d = 94 Then WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(Game, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                    If d = 95 Then Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(Game), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                    If d = 100 Then Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(Game), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                    If d = 101 Then Wmiddle = AddWindow(New SimpleEditTableWindowClass(Game), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                    If d = 96 Then Wmiddle = AddWindow(New SimpleLibraryWindowClass(Game), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                    If d = 98 Then Wmiddle = AddWindow(New SimpleEditMapWindowClass(Game), 0, 50, Game.ScreenWidth, 300)
                    If d = 99 Then Wmiddle = AddWindow(New SimpleEditUnitWindowClass(Game), 0, 50, Game.ScreenWidth, 300)
                    If d = 12 Then wdown = AddWindow(New MapWindowClass(Game, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                    sr.flag = True
                Case 4
                    If d = 94 And WEditMenu > -1 Then
                        WindowList(GetNr(WEditMenu)).DoRefresh()
                        WindowFlag(GetNr(WEditMenu)) = True
                    End If
                    If (d = 20 Or d = 69) And Wmiddle > -1 Then
                        WindowList(GetNr(Wmiddle)).DoRefresh()
                        WindowFlag(GetNr(Wmiddle)) = True
                    End If
                    If d = 12 And wdown > -1 Then
                        WindowList(GetNr(wdown)).DoRefresh()
                        WindowFlag(GetNr(wdown)) = True
                    End If
                    sr.flag = True
            End Select
        Next
        Return sr
    End Function
End Class
