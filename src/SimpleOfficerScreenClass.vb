''' <summary>
''' Runs a simple editing screen that starts with a single SimpleOfficerWindowClass covering the
''' whole screen and lets windows open, refresh or remove further edit panels through numbered
''' commands. Events arrive through the ScreenClass overrides and are passed to the child windows in
''' the base class's list. Each returned WindowReturnClass is walked command by command: type 3
''' changes screen, 5 and 6 open and close a popup, 1 removes, 4 refreshes and 2 adds a panel chosen
''' by CommandData. The integer fields keep AddWindow's handles, with -1 for an empty slot, and a
''' caption strip at the top right minimizes the form or leaves the editor.
''' </summary>
Public Class SimpleOfficerScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Top-bar handle; only add command 94 fills it and remove data 13 empties it, since no bar is
    ''' opened at construction.
    ''' </summary>
    Dim WEditMenu As Integer
    ''' <summary>
    ''' Main panel handle, first holding the full-screen window; remove data 3 or 4 clears it.
    ''' </summary>
    Dim Wmiddle As Integer
    ''' <summary>
    ''' Declared -1 so remove data 5 and refresh data 12 skip it until add command 12 opens a map
    ''' window.
    ''' </summary>
    Dim wdown As Integer = -1
    Dim wleft As Integer
    Dim worder As Integer
    Dim wup As Integer
    Dim OffSetX As Integer
    ''' <summary>
    ''' Sets up the screen with one window covering everything.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)

        ' Centring margin for a 1024-pixel layout, e.g. (1600 - 1024) / 2 = 288.
        OffSetX = (Game.ScreenWidth - 1024) / 2
        AllowRightMouse = True
        ' Marks 105 as the current simple-edit window.
        Game.EditObj.SimpleEditWindow = 105

        ' Unlike the other panels, which start at y = 50, this one begins at the origin and spans
        ' ScreenWidth by ScreenHeight, so any panel added later lies inside its rectangle.
        Wmiddle = AddWindow(New SimpleOfficerWindowClass(tgame), 0, 0, Game.ScreenWidth, Game.ScreenHeight)

    End Sub
    ''' <summary>
    ''' Ticks every child window and forwards only popup open and close requests to the caller.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim I As Integer
        Dim i2 As Integer
        Dim screenreturn As New ScreenReturnClass
        If WindowCounter > -1 Then


            ' Reverse order: the last window is ticked first, and its popup request ends the loop.
            For I = WindowCounter To 0 Step -1
                Dim WRC As WindowReturnClass
                WRC = WindowList(I).handleTimer()
                ' Sets the window's flag but never clears it.
                If WindowFlag(I) = False And WRC.Flag = True Then WindowFlag(I) = WRC.Flag
                If WRC.Flag = True Then
                    If WRC.Counter > -1 Then
                        For i2 = 0 To WRC.Counter
                            ' CommandData of a type 5 command is the popup's screen number.
                            If WRC.CommandType(i2) = 5 Then
                                screenreturn.OpenPopUp = True
                                screenreturn.NewScreen = WRC.CommandData(i2)
                                Return screenreturn
                            ElseIf WRC.CommandType(i2) = 6 Then
                                screenreturn.ClosePopUp = True
                                screenreturn.NewScreen = 0
                                Return screenreturn
                            End If
                        Next
                    End If
                    ' Any window that changed makes the whole screen report a change.
                    If WRC.Flag = True Then screenreturn.flag = WRC.Flag
                End If
            Next

            Return screenreturn
        End If


        Return screenreturn
    End Function
    ''' <summary>
    ''' Click handling: caption buttons first, then dispatch to a single child window.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim I As Integer
        Dim i2 As Integer
        Dim screenreturn As New ScreenReturnClass
        ' The minimize region runs from ScreenWidth - 51 to ScreenWidth - 29 in the top 24 rows;
        ' the click carries on to the windows afterwards.
        If (x > (Game.ScreenWidth - 52) And x < (Game.ScreenWidth - 28) And y < 25) Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        ' Exit region; only a Yes in the message box resets anything.
        If (x > (Game.ScreenWidth - 28) And x < (Game.ScreenWidth - 4) And y < 25) Then
            If MsgBox("Are you sure you want to exit the editor?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest") = MsgBoxResult.Yes Then
                ' Game data and editor settings are rebuilt so the next screen starts from fresh
                ' data and the initial menu.
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True

                ' Target screen is 1 when ModIntroType is 0, otherwise 12.
                If Game.ModIntroType = 0 Then screenreturn.NewScreen = 1
                If Game.ModIntroType <> 0 Then screenreturn.NewScreen = 12
                Return screenreturn
            End If
        End If

        If WindowCounter > -1 Then

            For I = 0 To WindowCounter
                ' The lowest list index whose rectangle strictly contains the point takes the
                ' click; while the full-screen window exists, a later panel is reached only if it
                ' sits before it in WindowList.
                If x > WindowX(I) And x < (WindowX(I) + WindowW(I)) And y > WindowY(I) And y < (WindowY(I) + WindowH(I)) Then
                    Dim WRC As WindowReturnClass
                    WRC = WindowList(I).HandleMouseClick(x - WindowX(I), y - WindowY(I), b)
                    ' The window's answer replaces its flag.
                    WindowFlag(I) = WRC.Flag
                    If WRC.Counter > -1 Then
                        ' Reply commands are handled in order; a screen switch or popup command
                        ' ends the handler.
                        For i2 = 0 To WRC.Counter

                            If WRC.CommandType(i2) = 3 Then
                                screenreturn.NewScreen = WRC.CommandData(i2)
                                Return screenreturn
                            ElseIf WRC.CommandType(i2) = 5 Then
                                screenreturn.OpenPopUp = True
                                screenreturn.NewScreen = WRC.CommandData(i2)
                                Return screenreturn
                            ElseIf WRC.CommandType(i2) = 6 Then
                                screenreturn.ClosePopUp = True
                                screenreturn.NewScreen = 0
                                Return screenreturn
                            ElseIf WRC.CommandType(i2) = 1 Then
                                ' Remove branch: a slot is emptied and set to -1 only if it still
                                ' holds a window.
                                If (WRC.CommandData(i2) = 4 Or WRC.CommandData(i2) = 3) And Wmiddle > -1 Then
                                    RemoveWindow(Wmiddle)
                                    Wmiddle = -1
                                End If
                                If WRC.CommandData(i2) = 2 And wleft > -1 Then
                                    RemoveWindow(wleft)
                                    wleft = -1
                                End If
                                If WRC.CommandData(i2) = 5 And wdown > -1 Then
                                    RemoveWindow(wdown)
                                    wdown = -1
                                End If
                                If WRC.CommandData(i2) = 13 And WEditMenu > -1 Then
                                    RemoveWindow(WEditMenu)
                                    WEditMenu = -1
                                End If
                                If WRC.CommandData(i2) = 7 And worder > -1 Then
                                    RemoveWindow(worder)
                                    worder = -1
                                End If
                            ElseIf WRC.CommandType(i2) = 4 Then

                                ' Refresh branch: data 94 the bar, 20 or 69 the main panel, 12 the
                                ' map.
                                If WRC.CommandData(i2) = 94 And WEditMenu > -1 Then
                                    WindowList(GetNr(WEditMenu)).DoRefresh()
                                    WindowFlag(GetNr(WEditMenu)) = True
                                End If
                                If (WRC.CommandData(i2) = 20 Or WRC.CommandData(i2) = 69) And Wmiddle > -1 Then
                                    WindowList(GetNr(Wmiddle)).DoRefresh()
                                    WindowFlag(GetNr(Wmiddle)) = True
                                End If
                                If WRC.CommandData(i2) = 12 And wdown > -1 Then
                                    WindowList(GetNr(wdown)).DoRefresh()
                                    WindowFlag(GetNr(wdown)) = True
                                End If
                            ElseIf WRC.CommandType(i2) = 2 Then

                                ' Add branch: there is no case for 107, 108 or 112 here, so those
                                ' codes do nothing on this screen.
                                If WRC.CommandData(i2) = 94 Then
                                    WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                                End If
                                If WRC.CommandData(i2) = 95 Then
                                    Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If WRC.CommandData(i2) = 100 Then
                                    Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If WRC.CommandData(i2) = 101 Then
                                    Wmiddle = AddWindow(New SimpleEditTableWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If WRC.CommandData(i2) = 96 Then
                                    Wmiddle = AddWindow(New SimpleLibraryWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If WRC.CommandData(i2) = 98 Then
                                    ' A 300-row panel ending at y = 350 leaves room for the map
                                    ' window.
                                    Wmiddle = AddWindow(New SimpleEditMapWindowClass(TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                                If WRC.CommandData(i2) = 12 Then
                                    ' The map window starts at y = 350; on a 1080-pixel screen it
                                    ' is 730 rows tall.
                                    wdown = AddWindow(New MapWindowClass(TGame, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                                End If
                                If WRC.CommandData(i2) = 99 Then
                                    Wmiddle = AddWindow(New SimpleEditUnitWindowClass(TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                            End If
                        Next
                    End If
                    ' Stops after the window that took the click.
                    screenreturn.flag = WRC.Flag
                    Return screenreturn
                End If
            Next

        End If
        ' The click landed outside every window.
        screenreturn.flag = False

        Return screenreturn
    End Function
    ''' <summary>
    ''' Pointer movement: caption hover states, overlay ownership and a single refresh command.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim I As Integer
        Dim i2 As Integer
        Dim screenreturn As New ScreenReturnClass
        ' Each button's hover state changes, and is reported, only on entry or exit.
        If (x > (Game.ScreenWidth - 52) And x < (Game.ScreenWidth - 28) And y < 25) Then
            If doMinimize = False Then doMinimize = True : screenreturn.flag = True
        Else
            If doMinimize = True Then doMinimize = False : screenreturn.flag = True
        End If
        If (x > (Game.ScreenWidth - 28) And x < (Game.ScreenWidth - 4) And y < 25) Then
            If doQuit = False Then doQuit = True : screenreturn.flag = True
        Else
            If doQuit = True Then doQuit = False : screenreturn.flag = True
        End If

        If WindowCounter > -1 Then

            For I = 0 To WindowCounter
                If x > WindowX(I) And x < (WindowX(I) + WindowW(I)) And y > WindowY(I) And y < (WindowY(I) + WindowH(I)) Then
                    Dim WRC As WindowReturnClass
                    WRC = WindowList(I).HandleMouseMove(x - WindowX(I), y - WindowY(I))
                    WindowFlag(I) = WRC.Flag
                    ' Clears the overlay of the window that last showed one when the pointer moves
                    ' to another, then records the current window if it reports an overlay.
                    If WRC.Overlay = True Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(I) Then
                            ClearOverlaySpecificWindow(LastOverlayWindow)
                        End If
                        If WRC.Overlay = True Then
                            LastOverlayWindow = WindowID(I)
                        End If
                    End If
                    If WRC.Counter > -1 Then
                        For i2 = 0 To WRC.Counter
                            ' Type 4 with data 29 refreshes the wup slot and ends the call.
                            If WRC.CommandType(i2) = 4 And WRC.CommandData(i2) = 29 Then
                                WindowList(GetNr(wup)).DoRefresh()
                                WindowFlag(GetNr(wup)) = True
                                screenreturn.flag = True
                                Return screenreturn
                            End If
                        Next
                    End If
                    ' A pending True from the caption checks is not downgraded.
                    If screenreturn.flag = False Then screenreturn.flag = WRC.Flag
                    Return screenreturn
                End If
            Next

            ' Outside every window, any recorded overlay is cleared.
            If LastOverlayWindow > 0 Then

                ClearOverlaySpecificWindow(LastOverlayWindow)

                screenreturn.flag = True

            End If

            Return screenreturn
        End If


        Return screenreturn
    End Function

    ''' <summary>
    ''' Key presses go to all windows in list order.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim I As Integer
        Dim I2 As Integer
        Dim WRC As New WindowReturnClass
        Dim SR As New ScreenReturnClass
        If WindowCounter > -1 Then

            For I = 0 To WindowCounter
                WRC = WindowList(I).HandleKeyPress(nr, False)
                If WindowFlag(I) = False Then WindowFlag(I) = WRC.Flag
                ' SR.flag accumulates here, but the end of the method sets it regardless.
                If SR.flag = False Then SR.flag = WRC.Flag
                If WRC.Counter > -1 Then
                    For I2 = 0 To WRC.Counter
                        ' A screen change or popup returns at once, skipping later windows.
                        If WRC.CommandType(I2) = 3 Then
                            SR.NewScreen = WRC.CommandData(I2)
                            Return SR
                        ElseIf WRC.CommandType(I2) = 5 Then
                            SR.OpenPopUp = True
                            SR.NewScreen = WRC.CommandData(I2)
                            Return SR
                        ElseIf WRC.CommandType(I2) = 6 Then
                            SR.ClosePopUp = True
                            SR.NewScreen = 0
                            Return SR
                        ElseIf WRC.CommandType(I2) = 1 Then
                            If (WRC.CommandData(I2) = 4 Or WRC.CommandData(I2) = 3) And Wmiddle > -1 Then
                                RemoveWindow(Wmiddle)
                                Wmiddle = -1
                            End If
                            If WRC.CommandData(I2) = 2 And wleft > -1 Then
                                RemoveWindow(wleft)
                                wleft = -1
                            End If
                            If WRC.CommandData(I2) = 5 And wdown > -1 Then
                                RemoveWindow(wdown)
                                wdown = -1
                            End If
                            If WRC.CommandData(I2) = 13 And WEditMenu > -1 Then
                                RemoveWindow(WEditMenu)
                                WEditMenu = -1
                            End If
                            If WRC.CommandData(I2) = 7 And worder > -1 Then
                                RemoveWindow(worder)
                                worder = -1
                            End If
                        ElseIf WRC.CommandType(I2) = 4 Then

                            If WRC.CommandData(I2) = 94 And WEditMenu > -1 Then
                                WindowList(GetNr(WEditMenu)).DoRefresh()
                                WindowFlag(GetNr(WEditMenu)) = True
                            End If
                            If (WRC.CommandData(I2) = 20 Or WRC.CommandData(I2) = 69) And Wmiddle > -1 Then
                                WindowList(GetNr(Wmiddle)).DoRefresh()
                                WindowFlag(GetNr(Wmiddle)) = True
                            End If
                            If WRC.CommandData(I2) = 12 And wdown > -1 Then
                                WindowList(GetNr(wdown)).DoRefresh()
                                WindowFlag(GetNr(wdown)) = True
                            End If
                        ElseIf WRC.CommandType(I2) = 2 Then
                            If WRC.CommandData(I2) = 94 Then
                                WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                            End If
                            If WRC.CommandData(I2) = 95 Then
                                Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If WRC.CommandData(I2) = 100 Then
                                Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If WRC.CommandData(I2) = 101 Then
                                Wmiddle = AddWindow(New SimpleEditTableWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If WRC.CommandData(I2) = 96 Then
                                Wmiddle = AddWindow(New SimpleLibraryWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If WRC.CommandData(I2) = 98 Then
                                Wmiddle = AddWindow(New SimpleEditMapWindowClass(TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                            If WRC.CommandData(I2) = 12 Then
                                wdown = AddWindow(New MapWindowClass(TGame, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                            End If
                            If WRC.CommandData(I2) = 99 Then
                                Wmiddle = AddWindow(New SimpleEditUnitWindowClass(TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                        End If
                    Next
                End If
            Next
            ' Reports True for any key when windows exist, whatever they answered.
            SR.flag = True

            Return SR
        Else
            ' No windows to receive the key.
            SR.flag = False

            Return SR
        End If

    End Function
End Class
