''' <summary>
''' Hosts the simple editor screen as a stack of child windows whose handles are kept in the fields
''' below, and turns each window's returned commands into changes of that stack or of the active
''' screen. The constructor opens one full-screen starting window. Timer ticks, clicks, mouse moves
''' and key presses are forwarded to the children, and their command lists are read in order.
''' Command type 2 adds a window, type 1 removes one, type 4 refreshes one, type 3 switches screen,
''' and types 5 and 6 open or close a popup. Click, key and timer handling return at once on types
''' 3, 5 or 6, so later commands in the same list are not run.
''' </summary>
Public Class SimpleHisScreenClass
    Inherits ScreenClass


    ''' <summary>
    ''' Each handle field holds the value AddWindow returned for its slot, and is set to -1 after
    ''' that window is removed so the `&gt; -1` checks skip it.
    ''' </summary>
    Dim WEditMenu As Integer
    Dim Wmiddle As Integer
    ''' <summary>
    ''' Starts at -1 so the remove and refresh branches for the lower map window do nothing until a
    ''' type 2 command with data 12 has created it.
    ''' </summary>
    Dim wdown As Integer
    Dim wleft As Integer
    Dim worder As Integer
    Dim wup As Integer
    Dim OffSetX As Integer


    ''' <summary>
    ''' Builds the screen on the base background and opens the first content window over the whole
    ''' screen. Its handle is stored in Wmiddle, so a later type 1 command with data 3 or 4 closes
    ''' it like any other middle panel.
    ''' </summary>
    Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)

        OffSetX = CInt((Game.ScreenWidth - 1024) / 2)

        ' Lets right-button clicks reach HandleMouseClick, which passes the button number `b` on
        ' to the child window.
        Me.AllowRightMouse = True

        Game.EditObj.SimpleEditWindow = 104
        wdown = -1
        Me.Wmiddle = Me.AddWindow(New SimpleHisWindowClass(tgame), 0, 0, Game.ScreenWidth, Game.ScreenHeight)

    End Sub


    ''' <summary>
    ''' Polls every child on each tick and only passes popup commands up. Any other command a child
    ''' returns from its timer is ignored here.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass

        Dim A As Integer
        Dim xscreen As New ScreenReturnClass
        Dim WReturn As WindowReturnClass
        Dim I As Integer
        If Me.WindowCounter > -1 Then
            ' Walks from the last-added window down to index 0, so the newest window gets the
            ' first chance to open or close a popup.
            For A = WindowCounter To 0 Step -1

                WReturn = Me.WindowList(A).handleTimer
                ' Only ever sets a window's redraw flag and never clears it, so a window already
                ' marked for redraw stays marked even when its own timer reports nothing.
                If Me.WindowFlag(A) = False And WReturn.Flag = True Then
                    Me.WindowFlag(A) = WReturn.Flag
                End If

                If WReturn.Flag = True Then
                    If WReturn.Counter > -1 Then
                        For I = 0 To WReturn.Counter
                            If WReturn.CommandType(I) = 5 Then
                                xscreen.OpenPopUp = True
                                xscreen.NewScreen = WReturn.CommandData(I)
                                Return xscreen
                            ElseIf WReturn.CommandType(I) = 6 Then
                                xscreen.ClosePopUp = True
                                xscreen.NewScreen = 0
                                Return xscreen
                            End If
                        Next
                    End If
                    If WReturn.Flag = True Then
                        xscreen.flag = WReturn.Flag
                    End If
                End If
            Next
            Return xscreen
        End If
        Return xscreen
    End Function
    ''' <summary>
    ''' Handles the top-right title-bar buttons first, then sends the click to the first window
    ''' (lowest index) whose bounds hold the point, and carries out that window's commands.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim A As Integer
        Dim xscreen As New ScreenReturnClass
        Dim I As Integer

        ' With a 1280-wide screen, the minimize area is x 1229 to 1251 and y 0 to 24, since both
        ' limits are strict. After minimizing, the click still goes on to the windows below.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        ' The exit area lies just right of the minimize area, from ScreenWidth-27 to
        ' ScreenWidth-5. If the user answers No, the click goes on to the window dispatch like any
        ' other.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit the editor?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest") = MsgBoxResult.Yes Then
                ' Replaces the current data with a fresh 25x25 DataClass and reloads the edit
                ' settings from editobj.txt before leaving, so the next screen starts from reset
                ' state.
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True

                ' Picks the screen to return to from Game.ModIntroType: 1 when it is 0, otherwise
                ' 12.
                If Game.ModIntroType = 0 Then
                    xscreen.NewScreen = 1
                Else
                    xscreen.NewScreen = 12
                End If
                Return xscreen
            End If
        End If
        If Me.WindowCounter > -1 Then
            Dim WReturn As WindowReturnClass
            For A = 0 To Me.WindowCounter
                ' Bounds are strict on all four sides, so a point exactly on a window's edge
                ' misses it. Only the first matching window is handled, because this branch always
                ' returns.
                If x > Me.WindowX(A) And x < (Me.WindowX(A) + Me.WindowW(A)) And y > Me.WindowY(A) And y < (Me.WindowY(A) + Me.WindowH(A)) Then
                    ' Converts to window-local coordinates, e.g. a click at (300, 400) on a window
                    ' placed at y 350 arrives as (300, 50).
                    WReturn = Me.WindowList(A).HandleMouseClick(x - Me.WindowX(A), y - Me.WindowY(A), b)
                    Me.WindowFlag(A) = WReturn.Flag

                    ' Commands run in list order, so a window can close a panel (type 1) and then
                    ' open its replacement (type 2) in a single return.
                    If WReturn.Counter > -1 Then
                        For I = 0 To WReturn.Counter
                            If WReturn.CommandType(I) = 3 Then
                                xscreen.NewScreen = WReturn.CommandData(I)
                                Return xscreen
                            End If
                            If WReturn.CommandType(I) = 5 Then
                                xscreen.OpenPopUp = True
                                xscreen.NewScreen = WReturn.CommandData(I)

                                Return xscreen
                            ElseIf WReturn.CommandType(I) = 6 Then
                                xscreen.ClosePopUp = True
                                xscreen.NewScreen = 0
                                Return xscreen
                            ElseIf WReturn.CommandType(I) = 1 Then

                                ' Data 3 and 4 both close whatever panel Wmiddle holds, which lets
                                ' one command clear the middle area before a new panel is added.
                                If WReturn.CommandData(I) = 4 Or WReturn.CommandData(I) = 3 Then
                                    If Wmiddle > -1 Then
                                        Me.RemoveWindow(Wmiddle)
                                        Wmiddle = -1
                                    End If
                                End If

                                If WReturn.CommandData(I) = 2 Then
                                    If wleft > -1 Then
                                        Me.RemoveWindow(wleft)
                                        wleft = -1
                                    End If
                                End If
                                If WReturn.CommandData(I) = 5 Then
                                    If wdown > -1 Then
                                        Me.RemoveWindow(wdown)
                                        wdown = -1
                                    End If
                                End If
                                If WReturn.CommandData(I) = 13 Then
                                    If WEditMenu > -1 Then
                                        Me.RemoveWindow(WEditMenu)
                                        WEditMenu = -1
                                    End If
                                End If
                                If WReturn.CommandData(I) = 7 Then
                                    If worder > -1 Then
                                        Me.RemoveWindow(worder)
                                        worder = -1
                                    End If
                                End If

                            End If
                            ' Refresh requests only act on windows that are open. The stored
                            ' handle goes through GetNr to get the WindowList index before
                            ' DoRefresh and the redraw flag are applied.
                            If WReturn.CommandType(I) = 4 Then

                                If WReturn.CommandData(I) = 94 And WEditMenu > -1 Then
                                    WindowList(GetNr(WEditMenu)).DoRefresh()
                                    WindowFlag(GetNr(WEditMenu)) = True
                                End If
                                If (WReturn.CommandData(I) = 20 Or WReturn.CommandData(I) = 69) And Wmiddle > -1 Then
                                    WindowList(GetNr(Wmiddle)).DoRefresh()
                                    WindowFlag(GetNr(Wmiddle)) = True
                                End If
                                If WReturn.CommandData(I) = 12 And wdown > -1 Then
                                    WindowList(GetNr(wdown)).DoRefresh()
                                    WindowFlag(GetNr(wdown)) = True
                                End If
                            End If

                            ' Layout of added windows: the options bar fills y 0 to 49, and full
                            ' panels fill from y 50 to the bottom. The map and unit panels stop at
                            ' y 350, where the lower map window begins.
                            If WReturn.CommandType(I) = 2 Then

                                If WReturn.CommandData(I) = 94 Then
                                    ' Adding a window while another handle is still in WEditMenu
                                    ' overwrites the handle. Any earlier close command in the same
                                    ' list is what removes the old window.
                                    WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DrawMod.TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                                End If
                                If WReturn.CommandData(I) = 95 Then
                                    Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If WReturn.CommandData(I) = 100 Then
                                    Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If WReturn.CommandData(I) = 101 Then
                                    Wmiddle = AddWindow(New SimpleEditTableWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If

                                If WReturn.CommandData(I) = 96 Then
                                    Wmiddle = AddWindow(New SimpleLibraryWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If WReturn.CommandData(I) = 98 Then
                                    ' Only 300 pixels tall, so together with the 50-pixel bar it
                                    ' ends at y 350 and leaves room for the map window that data
                                    ' 12 adds below.
                                    Wmiddle = AddWindow(New SimpleEditMapWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                                If WReturn.CommandData(I) = 99 Then
                                    Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                                If WReturn.CommandData(I) = 12 Then
                                    ' Fills from y 350 to the bottom. On a 768-high screen that is
                                    ' 418 pixels.
                                    wdown = AddWindow(New MapWindowClass(DrawMod.TGame, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                                End If
                            End If
                        Next
                    End If
                    ' The clicked window's own flag becomes the screen's redraw flag when no
                    ' command caused an early return.
                    xscreen.flag = WReturn.Flag
                    Return xscreen
                End If
            Next
            ' The click hit no window, so no redraw is asked for.
            xscreen.flag = False
            Return xscreen
        End If
        Return xscreen
    End Function
    ''' <summary>
    ''' Keeps the hover state of the two title-bar buttons and the overlay owner up to date, then
    ''' sends the move to the first window under the pointer.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim A As Integer
        Dim xscreen As New ScreenReturnClass
        Dim I As Integer

        ' The screen flag is raised only when the hover state changes, so crossing into or out of
        ' the button redraws once instead of on every move.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            If doMinimize = False Then
                doMinimize = True
                xscreen.flag = True
            End If
        Else
            If doMinimize = True Then
                doMinimize = False
                xscreen.flag = True
            End If
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If doQuit = False Then
                doQuit = True
                xscreen.flag = True
            End If
        Else
            If doQuit = True Then
                doQuit = False
                xscreen.flag = True
            End If
        End If

        If Me.WindowCounter > -1 Then
            Dim WReturn As WindowReturnClass
            For A = 0 To Me.WindowCounter
                If x > Me.WindowX(A) And x < (Me.WindowX(A) + Me.WindowW(A)) And y > Me.WindowY(A) And y < (Me.WindowY(A) + Me.WindowH(A)) Then
                    WReturn = Me.WindowList(A).HandleMouseMove(x - Me.WindowX(A), y - Me.WindowY(A))
                    Me.WindowFlag(A) = WReturn.Flag
                    ' LastOverlayWindow holds the WindowID of the window that last reported an
                    ' overlay. When the pointer moves into a different window, that old overlay is
                    ' cleared first. The ID is then replaced only if the new window reports its
                    ' own overlay.
                    If WReturn.Overlay = True Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And LastOverlayWindow <> Me.WindowID(A) Then
                            Me.ClearOverlaySpecificWindow(LastOverlayWindow)
                        End If
                        If WReturn.Overlay = True Then
                            LastOverlayWindow = Me.WindowID(A)
                        End If
                    End If


                    If WReturn.Counter > -1 Then
                        For I = 0 To WReturn.Counter

                            ' The only command handled on mouse move is a refresh of the wup
                            ' window (type 4, data 29), which returns right away with a redraw.
                            If WReturn.CommandType(I) = 4 Then
                                If WReturn.CommandData(I) = 29 Then
                                    WindowList(GetNr(wup)).DoRefresh()
                                    WindowFlag(GetNr(wup)) = True
                                    xscreen.flag = True
                                    Return xscreen
                                End If
                            End If
                        Next
                    End If

                    ' Keeps a true flag already set by a hover change, so a window reporting false
                    ' cannot cancel the redraw of the buttons.
                    If xscreen.flag = False Then
                        xscreen.flag = WReturn.Flag
                    End If

                    Return xscreen

                End If
            Next

            ' The pointer is over no window, so any overlay left by the last window is cleared and
            ' a redraw is asked for.
            If LastOverlayWindow > 0 Then
                Me.ClearOverlaySpecificWindow(LastOverlayWindow)
                xscreen.flag = True
            End If

            Return xscreen
        End If
        Return xscreen
    End Function

    ''' <summary>
    ''' Unlike clicks and moves, every window gets the key, from index 0 upward, not only the window
    ''' under the pointer. Each window's commands are run before the next window sees the key.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim A As Integer
        Dim WReturn1 As New WindowReturnClass
        Dim xscreen As New ScreenReturnClass
        Dim I As Integer
        If Me.WindowCounter > -1 Then
            For A = 0 To Me.WindowCounter
                ' The second argument is always False from this screen.
                WReturn1 = Me.WindowList(A).HandleKeyPress(nr, False)
                ' As in the timer handler, a window's redraw flag can be set here but never
                ' cleared.
                If Me.WindowFlag(A) = False Then
                    Me.WindowFlag(A) = WReturn1.Flag
                End If
                If xscreen.flag = False Then
                    xscreen.flag = WReturn1.Flag
                End If

                If WReturn1.Counter > -1 Then
                    For I = 0 To WReturn1.Counter
                        ' Same command handling as for clicks. A screen switch or popup command
                        ' stops the loop, so windows with higher indexes never receive the key.
                        If WReturn1.CommandType(I) = 3 Then
                            xscreen.NewScreen = WReturn1.CommandData(I)
                            Return xscreen
                        ElseIf WReturn1.CommandType(I) = 5 Then
                            xscreen.OpenPopUp = True
                            xscreen.NewScreen = WReturn1.CommandData(I)

                            Return xscreen
                        ElseIf WReturn1.CommandType(I) = 6 Then
                            xscreen.ClosePopUp = True
                            xscreen.NewScreen = 0
                            Return xscreen
                        ElseIf WReturn1.CommandType(I) = 1 Then
                            If WReturn1.CommandData(I) = 4 Or WReturn1.CommandData(I) = 3 Then
                                If Wmiddle > -1 Then
                                    Me.RemoveWindow(Wmiddle)
                                    Wmiddle = -1
                                End If
                            End If

                            If WReturn1.CommandData(I) = 2 Then
                                If wleft > -1 Then
                                    Me.RemoveWindow(wleft)
                                    wleft = -1
                                End If
                            End If
                            If WReturn1.CommandData(I) = 5 Then
                                If wdown > -1 Then
                                    Me.RemoveWindow(wdown)
                                    wdown = -1
                                End If
                            End If
                            If WReturn1.CommandData(I) = 13 Then
                                If WEditMenu > -1 Then
                                    Me.RemoveWindow(WEditMenu)
                                    WEditMenu = -1
                                End If
                            End If
                            If WReturn1.CommandData(I) = 7 Then
                                If worder > -1 Then
                                    Me.RemoveWindow(worder)
                                    worder = -1
                                End If
                            End If


                        End If
                        If WReturn1.CommandType(I) = 4 Then

                            If WReturn1.CommandData(I) = 94 And WEditMenu > -1 Then
                                WindowList(GetNr(WEditMenu)).DoRefresh()
                                WindowFlag(GetNr(WEditMenu)) = True
                            End If
                            If (WReturn1.CommandData(I) = 20 Or WReturn1.CommandData(I) = 69) And Wmiddle > -1 Then
                                WindowList(GetNr(Wmiddle)).DoRefresh()
                                WindowFlag(GetNr(Wmiddle)) = True
                            End If
                            If WReturn1.CommandData(I) = 12 And wdown > -1 Then
                                WindowList(GetNr(wdown)).DoRefresh()
                                WindowFlag(GetNr(wdown)) = True
                            End If

                        End If

                        ' Same window layout as the click handler. Data 12 and 99 are checked in
                        ' the other order, which has no effect because each command carries only
                        ' one data value.
                        If WReturn1.CommandType(I) = 2 Then

                            If WReturn1.CommandData(I) = 94 Then
                                WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DrawMod.TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                            End If
                            If WReturn1.CommandData(I) = 95 Then
                                Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If WReturn1.CommandData(I) = 100 Then
                                Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If WReturn1.CommandData(I) = 101 Then
                                Wmiddle = AddWindow(New SimpleEditTableWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If

                            If WReturn1.CommandData(I) = 96 Then
                                Wmiddle = AddWindow(New SimpleLibraryWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If WReturn1.CommandData(I) = 98 Then
                                Wmiddle = AddWindow(New SimpleEditMapWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                            If WReturn1.CommandData(I) = 12 Then
                                wdown = AddWindow(New MapWindowClass(DrawMod.TGame, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                            End If
                            If WReturn1.CommandData(I) = 99 Then
                                Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                        End If


                    Next
                End If
            Next
            ' Once any window has handled the key, a redraw is always asked for, whatever the
            ' windows' own flags said.
            xscreen.flag = True
            Return xscreen
        End If
        xscreen.flag = False
        Return xscreen
    End Function

End Class
