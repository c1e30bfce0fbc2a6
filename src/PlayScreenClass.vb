''' <summary>
''' Builds and runs the main in-game screen as a stack of child windows: a resource bar at the top,
''' a map band with a side panel at the right edge (plus a second panel on the left when Layout is
''' 1), an info strip, an order strip and a swappable bottom panel. The constructor picks the
''' starting bottom and map windows from Game.EditObj.CameFrom and then resets CameFrom to -1. Each
''' input handler either hit-tests or polls the child windows, passes the event on in window-local
''' coordinates and then runs the command list the window returns. Command types 3, 5 and 6 end the
''' handler with a screen or popup request, type 4 refreshes a window, type 1 removes one and type 2
''' creates one. Windows are tracked by the IDs AddWindow returns, kept in the W fields and turned
''' back into list indexes with GetNr, so a re-created window has to be stored again in its field.
''' </summary>
Public Class PlayScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Each W field holds the ID that AddWindow returned, not a list index. GetNr converts it
    ''' before WindowList or WindowFlag is touched, and RemoveWindow takes the ID itself. WLeft is
    ''' the PlayMainWindowClass panel at x = ScreenWidth - 220, reaching from y = 0 down to
    ''' ScreenHeight - 270.
    ''' </summary>
    Dim WLeft As Integer
    ''' <summary>
    ''' Wleft2 is assigned only when EditObj.Layout is 1, as a 220-pixel panel at x = 0 that starts
    ''' just under the resource bar.
    ''' </summary>
    Dim Wleft2 As Integer
    ''' <summary>
    ''' WRight is the middle band: the normal map, the full-width big minimap or the production
    ''' flap. It always starts at y = 35 and is ScreenHeight - 305 high.
    ''' </summary>
    Dim WRight As Integer
    ''' <summary>
    ''' WDown is the bottom slot and the window type that changes most often. Most variants are 1024
    ''' x 200 at y = ScreenHeight - 200, while PlayExtraWindowClass is full width and 210 high.
    ''' </summary>
    Dim WDown As Integer
    ''' <summary>
    ''' WOrder is the 40-pixel strip at y = ScreenHeight - 250, between the info strip and the
    ''' bottom slot.
    ''' </summary>
    Dim WOrder As Integer
    ''' <summary>
    ''' WUp is the 20-pixel info strip at y = ScreenHeight - 270, directly under the map band.
    ''' </summary>
    Dim WUp As Integer
    ''' <summary>
    ''' WRes is the 35-pixel bar at y = 0. Its width depends on whether the right-edge panel is
    ''' present (see the constructor).
    ''' </summary>
    Dim WRes As Integer

    ''' <summary>
    ''' Left edge that centres a 1024-wide bottom panel horizontally; on a 1920-wide screen (1920 -
    ''' 1024) / 2 = 448.
    ''' </summary>
    Dim OffSetX As Integer
    ''' <summary>
    ''' Top edge used only by the 1024 x 768 research window; on a 1080-high screen (1080 - 768) / 2
    ''' = 156, which centres it vertically.
    ''' </summary>
    Dim OffSetY As Integer


    ''' <summary>
    ''' The vertical bands fill the whole height: 35 for resources, ScreenHeight - 305 for the map,
    ''' 20 for info, 40 for orders and 200 or 210 for the bottom slot. At 1080 high the map covers
    ''' 35 to 810, info 810 to 830, orders 830 to 870, and the bottom slot 880 to 1080 (or 870 to
    ''' 1080 for the 210-high variant). CameFrom selects the first bottom window: 25 production, 65
    ''' design, 45 preferences, and anything else the PlayExtra window.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)


        AllowRightMouse = True


        Game.AIThreadRunning = False

        ' The / operator gives a Double that is rounded to Integer on assignment. An odd
        ' difference therefore rounds to even: a 1025-wide screen gives 0.5, which becomes 0. Both
        ' offsets are computed only here, so they keep the screen size present at construction.
        OffSetX = (Game.ScreenWidth - 1024) / 2
        OffSetY = (Game.ScreenHeight - 768) / 2

        If Game.EditObj.CameFrom = 25 Then

            ' If the selected hex on the current map has Location -1, the selection moves to the
            ' stored EditObj.OrderX/OrderY, so the windows created below are built with that hex
            ' selected.
            If Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(Game.SelectX, Game.SelectY).Location = -1 Then

                Game.SelectX = Game.EditObj.OrderX
                Game.SelectY = Game.EditObj.OrderY

            End If


            ' The production window receives the three lists saved in EditObj before the screen
            ' switch. The command-created production window further down passes -1 for all three
            ' instead.
            WDown = AddWindow(New ProdWindowClass(tgame, OwnBackground, OffSetX, Game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2, tgame.EditObj.TempProdList3), OffSetX, Game.ScreenHeight - 200, 1000, 200)

            ' With ProdFlap set, the production flap takes the whole map band and neither side
            ' panel is created on this path, so WLeft and Wleft2 are not assigned here.
            If Game.EditObj.ProdFlap = True Then

                WRight = AddWindow(New ProdFlapWindowClass(tgame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)

            Else
                ' The right-edge panel starts at y = 0, above the map band. For that reason the
                ' resource bar is shortened by 220 whenever this panel exists.
                WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)

                If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)

                ' Layout 1 adds a 220-wide left panel, so the map starts at x = 220 and loses 440
                ' pixels of width. On a 1920-wide screen it is 1480 wide, against 1700 without the
                ' left panel.
                If Game.EditObj.Layout = 1 Then
                    WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)

                Else
                    WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)

                End If

            End If

            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)

            ' With OrderType 24 or ProdFlap, the resource bar spans the full width and gets 220 as
            ' its second argument. Otherwise it stops 220 pixels short of the right edge, where
            ' the side panel begins at y = 0.
            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap = True Then

                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)

            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)

            End If

            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)

            Game.EditObj.CameFrom = -1

        ElseIf Game.EditObj.CameFrom = 65 Then

            ' A return from code 65 opens the design window with the two saved lists. The rest of
            ' the layout matches the non-flap branch of the production path.
            WDown = AddWindow(New SFDesignWindowClass(tgame, OwnBackground, OffSetX, Game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2), OffSetX, Game.ScreenHeight - 200, 1000, 200)
            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)

            If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)

            If Game.EditObj.Layout = 1 Then
                WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)

            Else
                WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)

            End If

            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)

            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap = True Then

                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)

            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)

            End If

            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)

            Game.EditObj.CameFrom = -1

        Else
            ' Code 45 places preferences at the centred x. The window itself receives 0 as its x
            ' argument there, while the command-created preferences window receives OffSetX.
            If Game.EditObj.CameFrom = 45 Then

                WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, 0, Game.ScreenHeight - 200), (Game.ScreenWidth - 1024) / 2, Game.ScreenHeight - 200, 1024, 200)

            Else
                ' The default bottom window is full width and 210 high, filling from ScreenHeight
                ' - 210 to the bottom with no gap under the order strip.
                WDown = AddWindow(New PlayExtraWindowClass(tgame, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)

            End If

            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)

            If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)

            If Game.EditObj.Layout = 1 Then
                WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)

            Else
                WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)

            End If

            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)

            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap = True Then

                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)

            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)

            End If

            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)


        End If

        ' Every path ends with CameFrom = -1. A later construction of this screen therefore takes
        ' the default branch unless the caller sets CameFrom again.
        Game.EditObj.CameFrom = -1


    End Sub


    ''' <summary>
    ''' Deals with the two title-bar buttons first, then gives the click to the first window, in
    ''' list order, whose rectangle strictly contains the point, and runs that window's commands.
    ''' Only one window ever receives a click. The result's flag is that window's Flag, False when
    ''' no window is hit, and the default when there are no windows.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sc As New ScreenReturnClass

        ' The minimise button is x strictly between ScreenWidth - 52 and ScreenWidth - 28, in the
        ' top 25 rows. Nothing returns here, so the same click still goes on to the window
        ' hit-test below.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If

        ' The quit button is the next 24 pixels to the right. The boundary x = ScreenWidth - 28
        ' belongs to neither button.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            ' On Yes, the game state is replaced by a fresh 25 x 25 DataClass, EditObj is reloaded
            ' from editobj.txt in AppPath, and screen 1 is requested with the initial menu
            ' flagged. On No, the click falls through to the windows.
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest") = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")

                ' The AI's LastRegime is reset to -1 only when the freshly created data has UseAI
                ' equal to 1.
                If Game.Data.UseAI = 1 Then
                    Game.NewAIObj.LastRegime = -1
                End If

                Game.EditObj.ShowInitialMenu = True
                sc.NewScreen = 1
                Return sc
            End If
        End If


        ' WindowCounter is the last valid index, and -1 means no windows exist. In that case the
        ' untouched default result is returned at the end.
        If WindowCounter > -1 Then
            Dim sn As Integer

            For j As Integer = 0 To WindowCounter
                ' The comparisons are strict, so a point exactly on a window's edge is not
                ' delivered to that window. HandleMouseMove, by contrast, counts edges as inside.
                If x > WindowX(j) And x < WindowX(j) + WindowW(j) And y > WindowY(j) And y < WindowY(j) + WindowH(j) Then

                    Dim wrf As WindowReturnClass
                    ' Coordinates are made relative to the window's top-left corner before it sees
                    ' them.
                    wrf = WindowList(j).HandleMouseClick(x - WindowX(j), y - WindowY(j), b)
                    WindowFlag(j) = wrf.Flag

                    ' Commands run in list order. Types 3, 5 and 6 return at once, so any commands
                    ' listed after them in the same list are not run.
                    If wrf.Counter > -1 Then
                        For k As Integer = 0 To wrf.Counter

                            If wrf.CommandType(k) = 3 Then
                                ' Type 3 asks for the screen whose number is in CommandData.
                                sc.NewScreen = wrf.CommandData(k)

                                Return sc

                            End If


                            If wrf.CommandType(k) = 5 Then
                                ' Type 5 opens a popup, using CommandData as its screen number.
                                sc.OpenPopUp = True
                                sc.NewScreen = wrf.CommandData(k)

                                Return sc
                            End If

                            If wrf.CommandType(k) = 6 Then
                                ' Type 6 closes the current popup and always reports screen 0.
                                sc.ClosePopUp = True
                                sc.NewScreen = 0

                                Return sc
                            End If


                            ' Type 4 refreshes an existing window picked by slot, whatever window
                            ' the slot currently holds. For example, 12, 52 and 53 all refresh
                            ' WRight, whether it shows the map, the production flap or the big
                            ' minimap. Each refresh also raises that window's WindowFlag.
                            If wrf.CommandType(k) = 4 Then


                                If wrf.CommandData(k) = 18 Then


                                    ' The field stores an ID, so it is translated to the current
                                    ' list index through GetNr on every use.
                                    sn = GetNr(WLeft)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                    ' Code 18 refreshes both side panels together, mirroring add
                                    ' code 18, which creates both.
                                    sn = GetNr(Wleft2)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If


                                ' Codes 40, 20, 39, 25, 30, 35, 61 and 63 all refresh the bottom
                                ' slot.
                                If wrf.CommandData(k) = 40 Then
                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True
                                End If


                                If wrf.CommandData(k) = 20 Then


                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 12 Then


                                    sn = GetNr(WRight)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 53 Then


                                    sn = GetNr(WRight)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 52 Then


                                    sn = GetNr(WRight)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If



                                ' Code 44 refreshes the order strip.
                                If wrf.CommandData(k) = 44 Then


                                    sn = GetNr(WOrder)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If


                                If wrf.CommandData(k) = 39 Then


                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If


                                ' Code 29 refreshes the info strip. It is the one refresh code
                                ' that HandleMouseMove also honours.
                                If wrf.CommandData(k) = 29 Then


                                    sn = GetNr(WUp)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 66 Then


                                    ' Code 66 refreshes the resource bar in place. The remove and
                                    ' add codes of the same number rebuild it instead.
                                    sn = GetNr(WRes)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 25 Then


                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 30 Then


                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 35 Then


                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 61 Then


                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                                If wrf.CommandData(k) = 63 Then


                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                End If

                            End If


                            'RemoveWindow
                            If wrf.CommandType(k) = 1 Then

                                'RightBird
                                If wrf.CommandData(k) = 3 Then
                                    ' Type 1 removes the window in a slot: 3 is WRight, 8 or 66 is
                                    ' WRes, 2 is both side panels and 5 is WDown. Because commands
                                    ' run in order, a remove listed before an add in the same list
                                    ' swaps the window held in that slot.
                                    RemoveWindow(WRight)
                                End If

                                'ResWindow
                                If wrf.CommandData(k) = 8 Or wrf.CommandData(k) = 66 Then
                                    ' For example, remove 66 followed by add 66 rebuilds the
                                    ' resource bar and picks its width again from the current
                                    ' OrderType and ProdFlap.
                                    RemoveWindow(WRes)
                                End If


                                ' Both side panels go together, matching add code 18, which
                                ' re-creates both.
                                If wrf.CommandData(k) = 2 Then
                                    RemoveWindow(WLeft)
                                    RemoveWindow(Wleft2)
                                End If


                                If wrf.CommandData(k) = 5 Then
                                    RemoveWindow(WDown)
                                End If

                            End If



                            'AddWindow

                            If wrf.CommandType(k) = 2 Then

                                ' Type 2 creates a window and stores its new ID in the slot field.
                                ' Code 18 rebuilds the right-edge panel, and the left one as well
                                ' when Layout is 1.
                                If wrf.CommandData(k) = 18 Then

                                    WLeft = AddWindow(New PlayMainWindowClass(Game, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)

                                    If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(TGame, 0), 0, 35, 220, Game.ScreenHeight - 305)

                                End If

                                ' Code 12 restores the normal map with the same two geometries the
                                ' constructor uses, chosen by Layout.
                                If wrf.CommandData(k) = 12 Then

                                    If Game.EditObj.Layout = 1 Then
                                        WRight = AddWindow(New MapWindowClass(TGame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
                                    Else
                                        WRight = AddWindow(New MapWindowClass(TGame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
                                    End If

                                End If

                                If wrf.CommandData(k) = 53 Then
                                    ' Code 53 fills the map band with the big minimap, spanning
                                    ' the full width whatever the Layout.
                                    WRight = AddWindow(New BigMiniMapWindowClass(Game, 305, 0), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                                End If

                                If wrf.CommandData(k) = 52 Then
                                    ' Code 52 puts the production flap across the full width of
                                    ' the map band, as the constructor does when ProdFlap is set.
                                    WRight = AddWindow(New ProdFlapWindowClass(TGame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                                End If


                                ' The width rule for the resource bar is the constructor's: full
                                ' width with 220 when OrderType is 24 or ProdFlap is set,
                                ' otherwise ScreenWidth - 220.
                                If wrf.CommandData(k) = 66 Then

                                    If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap = True Then
                                        WRes = AddWindow(New ResourceWindowClass(TGame, 220), 0, 0, Game.ScreenWidth, 35)
                                    Else
                                        WRes = AddWindow(New ResourceWindowClass(TGame, 0), 0, 0, Game.ScreenWidth - 220, 35)
                                    End If

                                End If

                                If wrf.CommandData(k) = 25 Then
                                    ' The bottom-slot variants share the 1024 x 200 rectangle at
                                    ' (OffSetX, ScreenHeight - 200). Code 25 opens the production
                                    ' window with -1 for all three lists.
                                    WDown = AddWindow(New ProdWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 48 Then
                                    WDown = AddWindow(New BuildWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 28 Then
                                    WDown = AddWindow(New NewUnitWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 59 Then
                                    WDown = AddWindow(New NewUnit2WindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 30 Then
                                    WDown = AddWindow(New TransferWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 61 Then
                                    WDown = AddWindow(New OfficerPoolWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 63 Then
                                    WDown = AddWindow(New ChangeModelWindowClass2(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 51 Then
                                    WDown = AddWindow(New AirSupplyWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 35 Then
                                    WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 20 Then
                                    ' Code 20 restores the default bottom window: full width, 210
                                    ' high, at x = 0.
                                    WDown = AddWindow(New PlayExtraWindowClass(Game, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)
                                End If


                                If wrf.CommandData(k) = 45 Then
                                    WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 37 Then
                                    ' Code 37 opens the research window at 1024 x 768, centred on
                                    ' screen rather than in the bottom band. It is still stored in
                                    ' WDown, so bottom-slot refresh codes and remove code 5 act on
                                    ' it.
                                    WDown = AddWindow(New OldResearchWindowClass(Game), OffSetX, OffSetY, 1024, 768)
                                End If

                                If wrf.CommandData(k) = 65 Then
                                    ' Code 65 opens the design window with -1 for both lists,
                                    ' unlike the constructor's path, which passes the saved lists.
                                    WDown = AddWindow(New SFDesignWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wrf.CommandData(k) = 39 Then
                                    WDown = AddWindow(New DipWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If


                            End If



                        Next

                    End If

                    ' Only the first window hit is processed, and its Flag becomes the screen's
                    ' result even if its commands only refreshed or replaced other windows.
                    sc.flag = wrf.Flag
                    Return sc

                End If
            Next

            ' No window contains the point.
            sc.flag = False
            Return sc

        End If


        Return sc

    End Function


    ''' <summary>
    ''' Tracks hover over the two title-bar buttons and the overlay owner, then passes the move to
    ''' the first window whose rectangle, edges included, contains the point. Of the returned
    ''' commands only type 4 with code 29 is acted on; other commands that come back from a move are
    ''' ignored.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim sc As New ScreenReturnClass

        ' doMinimize and doQuit change only when the pointer enters or leaves a button. So sc.flag
        ' is True on the move that changes hover state, not on every move inside the button.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            If doMinimize = False Then
                doMinimize = True
                sc.flag = True
            End If
        Else
            If doMinimize = True Then
                doMinimize = False
                sc.flag = True
            End If
        End If

        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If doQuit = False Then
                doQuit = True
                sc.flag = True
            End If
        Else
            If doQuit = True Then
                doQuit = False
                sc.flag = True
            End If
        End If

        If WindowCounter > -1 Then
            Dim sn As Integer

            For j As Integer = 0 To WindowCounter
                If x >= WindowX(j) And x <= WindowX(j) + WindowW(j) And y >= WindowY(j) And y <= WindowY(j) + WindowH(j) Then
                    Dim wrf As WindowReturnClass

                    wrf = WindowList(j).HandleMouseMove(x - WindowX(j), y - WindowY(j))
                    WindowFlag(j) = wrf.Flag


                    ' LastOverlayWindow keeps the window ID (not index) of the window whose
                    ' overlay is showing, and values of 0 or less mean none. Moving onto a
                    ' different window clears the old overlay before the new one, if any, is
                    ' recorded. If the same window stops reporting Overlay, its entry is neither
                    ' cleared nor replaced.
                    If wrf.Overlay Or LastOverlayWindow > 0 Then
                        'Need To CHeck If ForOverLay is the same is previous one
                        If (LastOverlayWindow > 0) And (LastOverlayWindow <> WindowID(j)) Then
                            ClearOverlaySpecificWindow(LastOverlayWindow)
                        End If

                        If wrf.Overlay Then
                            LastOverlayWindow = WindowID(j)
                        End If

                    End If

                    If wrf.Counter > -1 Then
                        For k As Integer = 0 To wrf.Counter

                            If wrf.CommandType(k) = 4 Then
                                ' Code 29 refreshes WUp and returns at once with flag True,
                                ' skipping the rest of the list.
                                If wrf.CommandData(k) = 29 Then
                                    sn = GetNr(WUp)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True
                                    sc.flag = True
                                    Return sc
                                End If
                            End If

                        Next

                    End If

                    ' A hover change on the title buttons keeps flag True even when the window
                    ' reports no change of its own.
                    If sc.flag = False Then
                        sc.flag = wrf.Flag
                    End If

                    Return sc
                End If
            Next

            ' The pointer is over no window, so any overlay still recorded is cleared and flag is
            ' set.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                sc.flag = True
            End If

            Return sc

        End If


        Return sc

    End Function


    ''' <summary>
    ''' Polls every window from the last index down to 0, so later windows get their timer first.
    ''' WindowFlag is only raised here, never cleared, so a change left pending by input survives
    ''' the tick. Commands are read only from windows whose result has Flag set. Unlike the input
    ''' handlers, the loop carries on after a window's commands, so several windows can act in one
    ''' tick.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass

        Dim sn As Integer
        Dim sc As New ScreenReturnClass

        If WindowCounter > -1 Then
            For j As Integer = WindowCounter To 0 Step -1

                Dim wrf As WindowReturnClass

                wrf = WindowList(j).handleTimer()

                If WindowFlag(j) = False And wrf.Flag = True Then
                    WindowFlag(j) = wrf.Flag
                End If

                If wrf.Flag = True Then
                    If wrf.Counter > -1 Then
                        For k As Integer = 0 To wrf.Counter
                            ' As in the input handlers, types 3, 5 and 6 end the tick at once and
                            ' drop the commands and windows not yet handled.
                            If wrf.CommandType(k) = 3 Then
                                sc.NewScreen = wrf.CommandData(k)
                                Return sc
                            End If

                            If wrf.CommandType(k) = 5 Then
                                sc.OpenPopUp = True
                                sc.NewScreen = wrf.CommandData(k)
                                Return sc
                            End If

                            If wrf.CommandType(k) = 6 Then
                                sc.ClosePopUp = True
                                sc.NewScreen = 0
                                Return sc
                            End If

                            If wrf.CommandType(k) = 4 Then
                                'DoRefresh
                                If wrf.CommandData(k) = 20 Then
                                    ' Timer refreshes support only codes 20 (bottom slot), 18
                                    ' (WLeft alone, without Wleft2) and 12 (map band), and each
                                    ' one sets the screen flag.
                                    sn = GetNr(WDown)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True
                                    sc.flag = True
                                End If
                                If wrf.CommandData(k) = 18 Then

                                    sn = GetNr(WLeft)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True
                                    sc.flag = True
                                End If

                                If wrf.CommandData(k) = 12 Then


                                    sn = GetNr(WRight)
                                    WindowList(sn).DoRefresh()
                                    WindowFlag(sn) = True

                                    sc.flag = True

                                End If
                            End If


                            'RemoveWindow
                            If wrf.CommandType(k) = 1 Then

                                ' Timer removals cover codes 3, 2 and 5; the resource bar cannot
                                ' be removed from a timer.
                                If wrf.CommandData(k) = 3 Then
                                    RemoveWindow(WRight)
                                    sc.flag = True
                                End If
                                If wrf.CommandData(k) = 2 Then
                                    RemoveWindow(WLeft)
                                    sc.flag = True

                                    RemoveWindow(Wleft2)
                                    sc.flag = True

                                End If

                                If wrf.CommandData(k) = 5 Then
                                    RemoveWindow(WDown)
                                    sc.flag = True
                                End If
                            End If
                            'AddWindow

                            If wrf.CommandType(k) = 2 Then

                                If wrf.CommandData(k) = 35 Then
                                    ' The only add a timer can issue is code 35, which puts the
                                    ' strategic window in the bottom slot.
                                    WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    sc.flag = True
                                    wrf.Flag = True
                                End If

                            End If
                        Next
                    End If

                    ' Any window with Flag set makes the result True, while a quiet window leaves
                    ' an earlier True as it is.
                    If wrf.Flag = True Then
                        sc.flag = wrf.Flag
                    End If

                End If

            Next
            Return sc
        End If

        Return sc

    End Function

    ''' <summary>
    ''' Sends the key to every window, from the last index down to 0, with False as the second
    ''' argument, rather than to a single window. Each window's command list is run in turn. Once
    ''' any window exists, the result flag is always True, so every key press reports a change.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim k As Integer
        Dim wrf As New WindowReturnClass
        Dim sn As Integer
        Dim sc As New ScreenReturnClass

        If WindowCounter > -1 Then

            For l As Integer = WindowCounter To 0 Step -1


                wrf = WindowList(l).HandleKeyPress(nr, False)

                ' WindowFlag is only raised here; a window already marked stays marked even if it
                ' reports no change.
                If WindowFlag(l) = False Then
                    WindowFlag(l) = wrf.Flag
                End If


                ' Commands are run for every window, whether or not its Flag is set.
                If wrf.Counter > -1 Then
                    For k = 0 To wrf.Counter
                        If wrf.CommandType(k) = 3 Then
                            sc.NewScreen = wrf.CommandData(k)
                            Return sc
                        End If

                        If wrf.CommandType(k) = 5 Then
                            sc.OpenPopUp = True
                            sc.NewScreen = wrf.CommandData(k)
                            Return sc
                        End If

                        If wrf.CommandType(k) = 6 Then
                            sc.ClosePopUp = True
                            sc.NewScreen = 0
                            Return sc
                        End If



                        If wrf.CommandType(k) = 4 Then


                            ' Code 18 refreshes both side panels. The WLeft index is looked up
                            ' again at the end so its flag is set as well.
                            If wrf.CommandData(k) = 18 Then
                                sn = GetNr(WLeft)
                                WindowList(sn).DoRefresh()

                                sn = GetNr(Wleft2)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True


                                sn = GetNr(WLeft)
                                WindowFlag(sn) = True

                            End If


                            If wrf.CommandData(k) = 40 Then
                                sn = GetNr(WDown)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True
                            End If


                            If wrf.CommandData(k) = 20 Then


                                sn = GetNr(WDown)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                            If wrf.CommandData(k) = 12 Then


                                sn = GetNr(WRight)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                            If wrf.CommandData(k) = 53 Then


                                sn = GetNr(WRight)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                            If wrf.CommandData(k) = 52 Then


                                sn = GetNr(WRight)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If


                            If wrf.CommandData(k) = 44 Then


                                sn = GetNr(WOrder)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If


                            If wrf.CommandData(k) = 39 Then


                                sn = GetNr(WDown)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If


                            If wrf.CommandData(k) = 29 Then


                                sn = GetNr(WUp)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                            If wrf.CommandData(k) = 66 Then


                                sn = GetNr(WRes)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                            If wrf.CommandData(k) = 25 Then


                                sn = GetNr(WDown)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                            If wrf.CommandData(k) = 30 Then


                                sn = GetNr(WDown)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                            If wrf.CommandData(k) = 35 Then


                                sn = GetNr(WDown)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                            If wrf.CommandData(k) = 61 Then


                                sn = GetNr(WDown)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If


                            If wrf.CommandData(k) = 63 Then


                                sn = GetNr(WDown)
                                WindowList(sn).DoRefresh()
                                WindowFlag(sn) = True

                            End If

                        End If


                        'RemoveWindow
                        If wrf.CommandType(k) = 1 Then

                            'RightBird
                            If wrf.CommandData(k) = 3 Then
                                RemoveWindow(WRight)
                            End If

                            'ResWindow
                            If wrf.CommandData(k) = 8 Then
                                RemoveWindow(WRes)
                            End If

                            ' Code 66 removes the resource bar, so an add 66 later in the same
                            ' list can rebuild it with the current width rule.
                            If wrf.CommandData(k) = 8 Or wrf.CommandData(k) = 66 Then
                                RemoveWindow(WRes)
                            End If

                            If wrf.CommandData(k) = 2 Then
                                RemoveWindow(WLeft)
                                RemoveWindow(Wleft2)
                            End If


                            If wrf.CommandData(k) = 5 Then
                                RemoveWindow(WDown)
                            End If

                        End If

                        'AddWindow

                        If wrf.CommandType(k) = 2 Then

                            If wrf.CommandData(k) = 18 Then

                                WLeft = AddWindow(New PlayMainWindowClass(Game, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)

                                If Game.EditObj.Layout = 1 Then Wleft2 = AddWindow(New PlaySecondMainWindowClass(TGame, 0), 0, 35, 220, Game.ScreenHeight - 305)
                            End If

                            If wrf.CommandData(k) = 12 Then

                                If Game.EditObj.Layout = 1 Then
                                    WRight = AddWindow(New MapWindowClass(TGame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
                                Else
                                    WRight = AddWindow(New MapWindowClass(TGame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
                                End If

                            End If

                            If wrf.CommandData(k) = 53 Then
                                WRight = AddWindow(New BigMiniMapWindowClass(Game, 305, 0), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                            End If

                            If wrf.CommandData(k) = 52 Then
                                WRight = AddWindow(New ProdFlapWindowClass(TGame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                            End If


                            If wrf.CommandData(k) = 66 Then

                                If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap = True Then
                                    WRes = AddWindow(New ResourceWindowClass(TGame, 220), 0, 0, Game.ScreenWidth, 35)
                                Else
                                    WRes = AddWindow(New ResourceWindowClass(TGame, 0), 0, 0, Game.ScreenWidth - 220, 35)
                                End If

                            End If

                            If wrf.CommandData(k) = 25 Then
                                WDown = AddWindow(New ProdWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 48 Then
                                WDown = AddWindow(New BuildWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 28 Then
                                WDown = AddWindow(New NewUnitWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 59 Then
                                WDown = AddWindow(New NewUnit2WindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 30 Then
                                WDown = AddWindow(New TransferWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 61 Then
                                WDown = AddWindow(New OfficerPoolWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 63 Then
                                WDown = AddWindow(New ChangeModelWindowClass2(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 51 Then
                                WDown = AddWindow(New AirSupplyWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 35 Then
                                WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 20 Then
                                WDown = AddWindow(New PlayExtraWindowClass(Game, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)
                            End If


                            If wrf.CommandData(k) = 45 Then
                                WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If


                            ' Code 38 opens the research window in this handler, while the click
                            ' handler uses 37 for it.
                            If wrf.CommandData(k) = 38 Then
                                WDown = AddWindow(New OldResearchWindowClass(Game), OffSetX, OffSetY, 1024, 768)
                            End If

                            If wrf.CommandData(k) = 65 Then
                                WDown = AddWindow(New SFDesignWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wrf.CommandData(k) = 39 Then
                                WDown = AddWindow(New DipWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If


                        End If


                    Next
                End If


            Next

            ' Set regardless of what the windows returned.
            sc.flag = True
            Return sc
        End If

        Return sc

    End Function

End Class
