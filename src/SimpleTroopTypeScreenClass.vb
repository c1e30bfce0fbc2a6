''' <summary>
''' Hosts the editor's windows and routes timer ticks, mouse clicks, mouse moves and key presses to
''' them, turning the commands each window returns into screen-level actions. It starts with one
''' full-screen SimpleTroopTypeWindowClass whose id is kept in Wmiddle. Commands of type 2 later add
''' windows: an options bar across the top 50 pixels, a panel below it, or a map from y 350 down.
''' Commands of type 1 remove windows, and the integer fields hold the ids that RemoveWindow and
''' GetNr take. Type 3, 5 and 6 commands end handling at once and hand a new screen, or a popup open
''' or close, back to the caller. The two 24-pixel boxes at the top right minimize the form or leave
''' the editor after a confirmation.
''' </summary>
Public Class SimpleTroopTypeScreenClass
    Inherits ScreenClass
    ''' <summary>
    ''' Id of the options bar added by type 2 command 94. Type 1 command 13 removes it and sets it
    ''' to -1, and refresh and removal both check for -1 first.
    ''' </summary>
    Dim WEditMenu As Integer
    ''' <summary>
    ''' Id of the main panel: first the full-screen window from the constructor, then whichever
    ''' panel type 2 commands 95, 96 or 98 to 101 add. Type 1 command 3 or 4 removes it and sets it
    ''' to -1.
    ''' </summary>
    Dim Wmiddle As Integer
    ''' <summary>
    ''' Id of the map window placed from y 350 to the bottom, or -1 when there is none.
    ''' </summary>
    Dim wdown As Integer
    Dim wleft As Integer
    Dim worder As Integer
    Dim wup As Integer
    ''' <summary>
    ''' Margin that would centre a 1024-wide layout; a 1280-wide screen gives (1280 - 1024) / 2 =
    ''' 128.
    ''' </summary>
    Dim OffSetX As Integer
    ''' <summary>
    ''' Passes the game's background image to the base screen and enables right-mouse handling. It
    ''' sets the edit object's window selector to 103 and opens one window covering the whole
    ''' screen, storing its id in Wmiddle.
    ''' </summary>
    Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref) 'dit moet op de eerste plaats in alle classes
        OffSetX = (Game.ScreenWidth - 1024) / 2
        AllowRightMouse = True
        Game.EditObj.SimpleEditWindow = 103
        ' No map window yet, so the command 12 refresh test sees it as missing.
        wdown = -1
        Wmiddle = AddWindow(New SimpleTroopTypeWindowClass(tgame), 0, 0, Game.ScreenWidth, Game.ScreenHeight)
    End Sub
    ''' <summary>
    ''' Polls the windows from the last in the list down to the first. The first type 5 or 6 command
    ''' from any window returns at once as a popup open (with the screen number in CommandData) or a
    ''' popup close, and the remaining windows are not polled that tick. Otherwise the result flag
    ''' is True when any window reported a change.
    ''' </summary>
    Overrides Function HandleTimer() As ScreenReturnClass
        Dim i As Integer, j As Integer
        Dim returnvalue As New ScreenReturnClass
        If WindowCounter > -1 Then
            For i = WindowCounter To 0 Step -1
                Dim wret As WindowReturnClass = WindowList(i).handleTimer
                ' Only raises the redraw mark, so a redraw already pending for this window
                ' survives a tick in which the window reports nothing.
                If WindowFlag(i) = False And wret.Flag = True Then
                    WindowFlag(i) = wret.Flag
                End If
                If wret.Flag = True Then 'check for commands
                    If wret.Counter > -1 Then
                        For j = 0 To wret.Counter
                            If wret.CommandType(j) = 5 Then
                                returnvalue.OpenPopUp = True
                                returnvalue.NewScreen = wret.CommandData(j)
                                Return returnvalue
                            End If
                            If wret.CommandType(j) = 6 Then
                                returnvalue.ClosePopUp = True
                                returnvalue.NewScreen = 0
                                Return returnvalue
                            End If
                        Next j
                    End If
                    If wret.Flag = True Then
                        returnvalue.flag = wret.Flag
                    End If
                End If
            Next i
            Return returnvalue
        End If
        Return returnvalue
    End Function
    ''' <summary>
    ''' Checks the two title-bar boxes first, then passes the click to the first window in list
    ''' order whose rectangle contains the point, using coordinates relative to that window. That
    ''' window's commands run in order: types 3, 5 and 6 return at once, type 1 removes a window,
    ''' type 4 refreshes one and type 2 adds one. A click that lands in no window returns flag
    ''' False.
    ''' </summary>
    Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass 'handles mouse clicks on screen
        Dim i As Integer, j As Integer
        Dim returnvalue As New ScreenReturnClass
        ' The minimize box spans x from width-52 to width-28, both exclusive, in the top 25 rows;
        ' on a 1024-wide screen that is x 973 to 995. After minimizing, the click still goes on to
        ' the window handling below.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then 'minimize
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        ' The close box covers the next 24 pixels, from width-28 to width-4 exclusive. Answering
        ' No lets the click go on to the windows.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit the editor?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest") = MsgBoxResult.Yes Then
                ' Replaces the scenario data with a new DataClass (25, 25, False) and reloads the
                ' edit object from editobj.txt, so the editor's state is dropped before the screen
                ' changes.
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                ' ModIntroType 0 leads to screen 1; any other value leads to screen 12.
                Select Case Game.ModIntroType
                    Case 0
                        returnvalue.NewScreen = 1
                    Case Else
                        returnvalue.NewScreen = 12
                End Select
                Return returnvalue
            End If
        End If
        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                ' The bounds are strict, so a click on a window's edge pixel is not delivered to
                ' it. Only the first matching window is handled, because the method returns after
                ' it.
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    Dim wret As WindowReturnClass = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                    WindowFlag(i) = wret.Flag
                    If wret.Counter > -1 Then
                        For j = 0 To wret.Counter
                            If wret.CommandType(j) = 3 Then
                                returnvalue.NewScreen = wret.CommandData(j)
                                Return returnvalue
                            End If


                            If wret.CommandType(j) = 5 Then
                                returnvalue.OpenPopUp = True
                                returnvalue.NewScreen = wret.CommandData(j)
                                Return returnvalue
                            End If
                            If wret.CommandType(j) = 6 Then
                                returnvalue.ClosePopUp = True
                                returnvalue.NewScreen = 0
                                Return returnvalue
                            End If
                            ' Type 1 removes the window named by the data value, and data 3 and 4
                            ' both remove the panel. Each id is reset to -1 so that later refresh
                            ' and removal checks skip that window.
                            If wret.CommandType(j) = 1 Then
                                If wret.CommandData(j) = 4 Or wret.CommandData(j) = 3 Then
                                    If Wmiddle > -1 Then
                                        RemoveWindow(Wmiddle)
                                        Wmiddle = -1
                                    End If
                                End If
                                If wret.CommandData(j) = 2 Then
                                    If wleft > -1 Then
                                        RemoveWindow(wleft)
                                        wleft = -1
                                    End If
                                End If
                                If wret.CommandData(j) = 5 Then
                                    If wdown > -1 Then
                                        RemoveWindow(wdown)
                                        wdown = -1
                                    End If
                                End If
                                If wret.CommandData(j) = 13 Then
                                    If WEditMenu > -1 Then
                                        RemoveWindow(WEditMenu)
                                        WEditMenu = -1
                                    End If
                                End If
                                If wret.CommandData(j) = 7 Then
                                    If worder > -1 Then
                                        RemoveWindow(worder)
                                        worder = -1
                                    End If
                                End If
                            End If
                            ' Type 4 refreshes a window that is open. The stored id is turned into
                            ' a list slot with GetNr, and WindowFlag marks that slot for redraw.
                            ' The map refresh (12) also requires a panel to be open.
                            If wret.CommandType(j) = 4 Then
                                If wret.CommandData(j) = 94 And WEditMenu > -1 Then
                                    WindowList(GetNr(WEditMenu)).DoRefresh()
                                    WindowFlag(GetNr(WEditMenu)) = True
                                End If
                                If (wret.CommandData(j) = 20 Or wret.CommandData(j) = 69) And Wmiddle > -1 Then
                                    WindowList(GetNr(Wmiddle)).DoRefresh()
                                    WindowFlag(GetNr(Wmiddle)) = True
                                End If
                                If wret.CommandData(j) = 12 And Wmiddle > -1 And wdown > -1 Then
                                    WindowList(GetNr(wdown)).DoRefresh()
                                    WindowFlag(GetNr(wdown)) = True
                                End If

                            End If
                            ' Type 2 adds a window. Data 94 adds a full-width bar 50 high at the
                            ' top, and 95, 96, 100 and 101 add a panel filling everything below
                            ' it. Data 98 and 99 add a 300-high panel from y 50 to y 350, leaving
                            ' room for the map that 12 adds. Adding a window overwrites the stored
                            ' id.
                            If wret.CommandType(j) = 2 Then
                                If wret.CommandData(j) = 94 Then
                                    WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DrawMod.TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                                End If
                                If wret.CommandData(j) = 95 Then
                                    Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If

                                If wret.CommandData(j) = 100 Then
                                    Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If wret.CommandData(j) = 101 Then
                                    Wmiddle = AddWindow(New SimpleEditTableWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If wret.CommandData(j) = 96 Then
                                    Wmiddle = AddWindow(New SimpleLibraryWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If wret.CommandData(j) = 98 Then
                                    Wmiddle = AddWindow(New SimpleEditMapWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                                If wret.CommandData(j) = 99 Then
                                    Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                                If wret.CommandData(j) = 12 Then
                                    ' The map starts at 50*7 = 350, right under the 300-high panel
                                    ' that begins at 50; on a 768-high screen it is 768 - 350 =
                                    ' 418 high.
                                    wdown = AddWindow(New MapWindowClass(DrawMod.TGame, 50 * 7, 0, -2), 0, 50 * 7, Game.ScreenWidth, Game.ScreenHeight - 50 * 7)
                                End If
                            End If

                        Next j
                    End If
                    ' The result mirrors only the flag of the window that was clicked.
                    returnvalue.flag = wret.Flag
                    Return returnvalue
                End If
            Next i
            returnvalue.flag = False
            Return returnvalue
        End If
        Return returnvalue
    End Function
    ''' <summary>
    ''' Tracks hovering over the minimize and close boxes in doMinimize and doQuit, and sets the
    ''' flag only when a hover state changes, so the title bar redraws once on entering and once on
    ''' leaving. The move then goes to the first window containing the point. LastOverlayWindow
    ''' keeps the id of the window that last reported an overlay, so that overlay can be cleared
    ''' when the pointer moves elsewhere.
    ''' </summary>
    Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass 'handles mouse movement on screen
        Dim i As Integer, j As Integer
        Dim returnvalue As New ScreenReturnClass
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then 'minimize
            If doMinimize = False Then
                doMinimize = True
                returnvalue.flag = True
            End If
        Else
            If doMinimize = True Then
                doMinimize = False
                returnvalue.flag = True
            End If
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then 'close
            If doQuit = False Then
                doQuit = True
                returnvalue.flag = True
            End If
        Else
            If doQuit = True Then
                doQuit = False
                returnvalue.flag = True
            End If
        End If

        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    Dim wret As WindowReturnClass = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
                    WindowFlag(i) = wret.Flag
                    ' An old overlay is cleared only when it belongs to a different window id than
                    ' the one now under the pointer. A window reporting an overlay becomes the new
                    ' owner.
                    If wret.Overlay = True Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(i) Then ClearOverlaySpecificWindow(LastOverlayWindow)
                        If wret.Overlay = True Then LastOverlayWindow = WindowID(i)
                    End If
                    If wret.Counter > -1 Then
                        For j = 0 To wret.Counter
                            ' Type 4 command 29 refreshes the window whose id is in wup, marks it
                            ' for redraw and returns at once.
                            If wret.CommandType(j) = 4 Then
                                If wret.CommandData(j) = 29 Then
                                    WindowList(GetNr(wup)).DoRefresh()
                                    WindowFlag(GetNr(wup)) = True
                                    returnvalue.flag = True
                                    Return returnvalue
                                End If
                            End If
                        Next j
                    End If
                    ' A hover change in the title bar has already requested a redraw; otherwise
                    ' the window's own flag decides.
                    If returnvalue.flag = False Then
                        returnvalue.flag = wret.Flag
                    End If
                    Return returnvalue
                End If
            Next i
            ' The pointer is over no window, so any remaining overlay is cleared and a redraw is
            ' requested.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                returnvalue.flag = True
            End If
            Return returnvalue
        End If
        Return returnvalue
    End Function
    ''' <summary>
    ''' Unlike a click, each key goes to every window in list order, with False as the second
    ''' argument. Each window's commands get the same handling as mouse clicks, and types 3, 5 and 6
    ''' stop and return at once. When any window exists, the result flag is forced True after the
    ''' loop, so a key that reaches the end always asks for a redraw; with no windows the flag is
    ''' False.
    ''' </summary>
    Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass 'handles keypresss, probably only for glyphs
        Dim i As Integer, j As Integer
        Dim value As New WindowReturnClass
        Dim returnvalue As New ScreenReturnClass

        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                value = WindowList(i).HandleKeyPress(nr, False)
                ' Only raises a window's redraw mark, never clears it, while the result flag
                ' becomes True as soon as any window reports a change.
                If WindowFlag(i) = False Then WindowFlag(i) = value.Flag
                If returnvalue.flag = False Then returnvalue.flag = value.Flag
                If value.Counter > -1 Then
                    For j = 0 To value.Counter
                        If value.CommandType(j) = 3 Then
                            returnvalue.NewScreen = value.CommandData(j)
                            Return returnvalue
                        End If
                        If value.CommandType(j) = 5 Then
                            returnvalue.OpenPopUp = True
                            returnvalue.NewScreen = value.CommandData(j)
                            Return returnvalue
                        End If
                        If value.CommandType(j) = 6 Then
                            returnvalue.ClosePopUp = True
                            returnvalue.NewScreen = 0
                            Return returnvalue
                        End If
                        ' Removal works the same as in the click handler: each data value names
                        ' one stored id, and that id is reset to -1 after removal.
                        If value.CommandType(j) = 1 Then
                            If value.CommandData(j) = 4 Or value.CommandData(j) = 3 Then
                                If Wmiddle > -1 Then
                                    RemoveWindow(Wmiddle)
                                    Wmiddle = -1
                                End If
                            End If
                            If value.CommandData(j) = 2 Then
                                If wleft > -1 Then
                                    RemoveWindow(wleft)
                                    wleft = -1
                                End If
                            End If
                            If value.CommandData(j) = 5 Then
                                If wdown > -1 Then
                                    RemoveWindow(wdown)
                                    wdown = -1
                                End If
                            End If
                            If value.CommandData(j) = 13 Then
                                If WEditMenu > -1 Then
                                    RemoveWindow(WEditMenu)
                                    WEditMenu = -1
                                End If
                            End If
                            If value.CommandData(j) = 7 Then
                                If worder > -1 Then
                                    RemoveWindow(worder)
                                    worder = -1
                                End If
                            End If
                        End If
                        If value.CommandType(j) = 4 Then
                            If value.CommandData(j) = 94 And WEditMenu > -1 Then
                                WindowList(GetNr(WEditMenu)).DoRefresh()
                                WindowFlag(GetNr(WEditMenu)) = True
                            End If

                            If (value.CommandData(j) = 20 Or value.CommandData(j) = 69) And Wmiddle > -1 Then
                                WindowList(GetNr(Wmiddle)).DoRefresh()
                                WindowFlag(GetNr(Wmiddle)) = True
                            End If
                            If value.CommandData(j) = 12 And Wmiddle > -1 And wdown > -1 Then
                                WindowList(GetNr(wdown)).DoRefresh()
                                WindowFlag(GetNr(wdown)) = True
                            End If
                        End If

                        ' The additions are the same as in the click handler, checked in a
                        ' different order. Each data value matches exactly one branch, so the
                        ' order does not change the outcome.
                        If value.CommandType(j) = 2 Then
                            If value.CommandData(j) = 94 Then
                                WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DrawMod.TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                            End If
                            If value.CommandData(j) = 95 Then
                                Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If value.CommandData(j) = 100 Then
                                Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If value.CommandData(j) = 101 Then
                                Wmiddle = AddWindow(New SimpleEditTableWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If value.CommandData(j) = 96 Then
                                Wmiddle = AddWindow(New SimpleLibraryWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If value.CommandData(j) = 98 Then
                                Wmiddle = AddWindow(New SimpleEditMapWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                            If value.CommandData(j) = 12 Then
                                wdown = AddWindow(New MapWindowClass(DrawMod.TGame, 50 * 7, 0, -2), 0, 50 * 7, Game.ScreenWidth, Game.ScreenHeight - 50 * 7)
                            End If
                            If value.CommandData(j) = 99 Then
                                Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DrawMod.TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                        End If

                    Next j

                End If
            Next i

            ' Set whatever the windows reported.
            returnvalue.flag = True
            Return returnvalue
        End If
        returnvalue.flag = False
        Return returnvalue

    End Function
End Class
