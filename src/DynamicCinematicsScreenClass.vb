' Shows a paged cinematic sequence driven by the string list whose ID is in rule variable 971;
' each row gives a page number in column 0, a row kind in column 3, a file name in column 2 and a
' mode in column 1. The constructor starts at the lowest positive page and calls loadPageStuff,
' which frees the previous page's bitmaps. It then loads either a plain picture or a 1920x1080
' picture that loadSpecificFullBmp_NEWGFX builds from vidcom layers, with layers kept or dropped
' by CheckVidcomVars against context values from the page's rows. A left click, the space key or
' an expired page timer moves pagenr to the next higher page number in the list; when there is
' none, the cursor is restored, the bitmaps are freed and the screen hands over to screen 13 or
' 11. Tab rectangles in TabList jump straight to other screens, and a popup in UdsWindow takes
' clicks, moves and tooltips inside its rectangle while udsActive is set.
Partial Public Class DynamicCinematicsScreenClass
    Inherits ScreenClass


    ''' <summary>
    ''' Runs once per visit. It records the real turn and round in EditObj, saves the form cursor in
    ''' tempCursor so Escape or the last page can put it back, and shows the default cursor
    ''' meanwhile. It then finds the first page and loads it, so fullBmp and the bmp slots are
    ''' filled before the first paint.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        Game.HandyFunctionsObj.LoadVidcomPrefs()
        Game.EditObj.RealTurn = Game.Data.Turn
        Game.EditObj.RealRound = Game.Data.Round
        TabList = New SimpleStringList

        ' pagenr starts at the 9999999 sentinel so the scan below can only lower it. If no row has
        ' a positive page number it stays at 9999999, nothing is loaded, and the first click,
        ' space or timer end finds no higher page and leaves the screen.
        pagenr = 9999999
        ' lastpagenr collects the highest page number in column 0; rows with page 0 or below still
        ' count here, unlike for pagenr.
        lastpagenr = 0
        lastTime = Now()
        ' The cursor is restored from tempCursor on every exit through Escape or past the last
        ' page; exits through a tab jump leave the default cursor in place.
        tempCursor = Game.FormRef.Cursor
        Game.FormRef.Cursor = Cursors.Default

        Dim j As Integer

        ' The list index is looked up again from rule variable 971 in each handler that needs it,
        ' instead of being stored in a field.
        Dim myCinemSL As Integer = Game.HandyFunctionsObj.GetStringListByID(CInt(Game.Data.RuleVar(971)))

        ' The loops in this class run from 0 To Length inclusive, so bmpLink gets one entry per
        ' row index that the loops visit. loadPageStuff sizes it again on every page load.
        ReDim bmpLink(Game.Data.StringListObj(myCinemSL).Length)

        For j = 0 To Game.Data.StringListObj(myCinemSL).Length
            ' Column 0 holds text and is compared with Integer fields through VB's implicit
            ' conversion. Example: rows with pages 3, 5, 0 and 7 give lastpagenr 7 and pagenr 3,
            ' because the row with page 0 fails the "> 0" test in the next condition.
            If Game.Data.StringListObj(myCinemSL).Data(j, 0) > lastpagenr Then
                lastpagenr = Game.Data.StringListObj(myCinemSL).Data(j, 0)
            End If
            If Game.Data.StringListObj(myCinemSL).Data(j, 0) > 0 And Game.Data.StringListObj(myCinemSL).Data(j, 0) < pagenr Then
                pagenr = Game.Data.StringListObj(myCinemSL).Data(j, 0)
            End If
        Next

        ' HandleTimer only ends a page by itself while timerActive is True, and the popup only
        ' takes input while udsActive is True; both start off.
        timerActive = False
        udsActive = False

        ' A counter of -1 means the vidcom graphics have not been indexed yet. The index is built
        ' here once, before loadPageStuff can reach GetVidcomObj through
        ' loadSpecificFullBmp_NEWGFX.
        If Game.CustomBitmapObj.seNewGfxVidcomCounter = -1 Then
            Game.CustomBitmapObj.IndexNewGraphicsVidcom()
        End If

        loadPageStuff(pagenr)
    End Sub

    ''' <summary>
    ''' pagenr is the page on screen; it only moves upward, to the smallest page number in the list
    ''' that is greater than it. 9999999 means no page is left.
    ''' </summary>
    Dim pagenr, lastpagenr As Integer
    ''' <summary>
    ''' fullBmp is the page's main picture, either read from a file or built from layers. This
    ''' screen owns it, and it is disposed in unloadAnyStuff and before each reload.
    ''' </summary>
    Dim fullBmp As Bitmap
    ''' <summary>
    ''' Set by loadPageStuff when the kind-1 row of the page has 3 in column 1; unloadAnyStuff
    ''' clears it.
    ''' </summary>
    Dim fullBmpCenterScale As Boolean = False
    ''' <summary>
    ''' bmp has 20 slots, 0 to 19. loadPageStuff fills at most 19 of them (slots 0 to 18) from
    ''' kind-2 rows, and bmpLink maps each list row index to its slot, or -1 when the row has no
    ''' picture on this page.
    ''' </summary>
    Dim bmp(19) As Bitmap, bmpLink() As Integer
    ''' <summary>
    ''' lastTime is when the text last blinked; HandleTimer compares the current time with it and
    ''' resets it after each blink.
    ''' </summary>
    Dim lastTime As Date
    Dim textRotateNumber As Integer = 1
    ''' <summary>
    ''' textSize lengthens the blink delay by 30 ms per unit: 0 gives 1000 ms and 20 gives 1600 ms.
    ''' </summary>
    Dim textSize As Integer = 0
    Dim timerActive As Boolean
    Dim timerMs As Integer
    ''' <summary>
    ''' timerStart and timerMs define a timed page: once more than timerMs milliseconds have passed
    ''' since timerStart, HandleTimer closes any popup and advances as if the left button had been
    ''' clicked.
    ''' </summary>
    Dim timerStart As Date
    ''' <summary>
    ''' firstRenderDone is set back to False whenever a new page is loaded by a click, space or
    ''' timer.
    ''' </summary>
    Dim udsActive, firstRenderDone As Boolean
    Dim UdsId As Integer
    Dim UdsWindow As WindowClass
    ''' <summary>
    ''' udsX, udsY, udsW and udsH are the popup's screen rectangle. Mouse positions inside it are
    ''' made relative by subtracting udsX and udsY before being passed to the popup. udsNewEvent
    ''' keeps the event ID whose follow-up popup text was left pending.
    ''' </summary>
    Dim udsX, udsY, udsW, udsH, udsNewEvent As Integer
    ''' <summary>
    ''' With no button in the popup, any left click closes it and goes on to advance the page; with
    ''' a button, a click only advances once a button reports an event.
    ''' </summary>
    Dim udsContainsButton As Boolean
    ''' <summary>
    ''' udsTv0 is passed as the second argument to DoCheckSpecificEvent when a popup button fires.
    ''' </summary>
    Dim udsTv0 As Integer
    Dim tempCursor As Cursor
    ''' <summary>
    ''' fullBmpName holds the path of the last plain picture or the name of the last drawn layer,
    ''' and is cleared by unloadAnyStuff.
    ''' </summary>
    Dim fullBmpName As String = ""
    ''' <summary>
    ''' Each TabList row is a hot rectangle: Data1 and Data2 give the corner, Data3 and Data4 the
    ''' width and height, Data5 an action code and Id the tooltip text. The list starts empty in the
    ''' constructor.
    ''' </summary>
    Dim TabList As SimpleStringList

    ''' <summary>
    ''' Adds one tooltip area for an action card at (tx, ty). The text is the card text, then the
    ''' card's MouseOver text, then bullet lines taken from list 278 rows tagged with the card's
    ''' key. Each area is tagged with optMouseId when that is positive and with cardNr otherwise, so
    ''' repeated calls for the same spot or tag add nothing.
    ''' </summary>
    Public Sub Helper_MakeMouseOverForStratagem(madeWithNewGfx As Boolean, tx As Integer, ty As Integer, cardNr As Integer, Optional tw As Integer = -1, Optional th As Integer = -1, Optional optMouseId As Integer = -1)
        Dim desc As String
        Dim trigger As String = ""
        Dim r As Integer
        ' List 278 of SE_Data holds the per-key trigger texts scanned below: column 0 carries the
        ' bracketed key and column 6 the text.
        Dim [lib] As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 278, 0, 0))
        Dim Trig As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 279, 0, 0))
        Dim i As Integer
        Dim item As Integer
        Dim templibKeyword, templibText As String

        Dim templibID As Integer = [lib]
        ' TempVar0 is the card's key into that list; a card whose key is below 1 gets no tooltip
        ' at all.
        Dim templibKey As Integer = Game.Data.ActionCardObj(cardNr).TempVar0
        If templibKey < 1 Then
            Exit Sub
        End If

        ' Duplicate guard: an existing area with the same top-left corner, or carrying the same
        ' tag in MouseData2, ends the call. The tag chosen here matches the one written at the end
        ' of the method.
        For r = 0 To MouseCounter
            If MouseRect(r).X = tx And MouseRect(r).Y = ty Then
                Exit Sub
            End If
            If optMouseId > 0 Then
                If MouseData2(r) = optMouseId Then
                    Exit Sub
                End If
            Else
                If MouseData2(r) = cardNr Then
                    Exit Sub
                End If
            End If
        Next

        ' If either size is missing, both fall back to 190x260; a caller passing a width of 300
        ' with a height of -1 still gets 190x260.
        If tw = -1 Or th = -1 Then
            tw = 190 * 1
            th = 260 * 1
        End If

        ' With key 12 the keyword is "[12]"; the closing bracket keeps it from matching "[120]".
        ' The search is case-sensitive (Binary), and every row whose column 0 contains the keyword
        ' anywhere adds its column 6 text.
        templibKeyword = "[" & templibKey.ToString & "]"
        For i = 0 To Game.Data.StringListObj(templibID).Length
            templibText = Game.Data.StringListObj(templibID).Data(i, 0)
            If InStr(templibText, templibKeyword, CompareMethod.Binary) > 0 Then
                templibText = Game.Data.StringListObj(templibID).Data(i, 6)
                ' Texts of one character or fewer are skipped; each longer one becomes a "• " line
                ' ending in CRLF.
                If templibText.Length > 1 Then
                    trigger = trigger & "• " & templibText & vbCrLf
                End If
            End If
        Next
        item = cardNr
        ' A MouseOver text longer than one character comes first. The bullets then follow under an
        ' upper-case "UPON PLAY:" heading, or the bullets are dropped if there are none. With no
        ' MouseOver text, the bullets stay on their own.
        If Game.Data.ActionCardObj(cardNr).MouseOver.Length > 1 Then
            If trigger.Length > 1 Then
                trigger =
      Game.Data.ActionCardObj(cardNr).MouseOver & vbCrLf & vbCrLf & "Upon play:".ToUpper() _
      & vbCrLf & trigger
            Else
                trigger = Game.Data.ActionCardObj(cardNr).MouseOver
            End If
        End If

        ' The final description is the card text, a blank line, then the trigger block when it is
        ' not empty.
        desc = Game.Data.ActionCardObj(cardNr).Text
        If trigger.Length > 0 Then
            desc = desc & vbCrLf & vbCrLf & trigger
        End If
        ' The two tag writes below go to index MouseCounter, which is taken to be the entry
        ' AddMouse has just appended.
        AddMouse(New Rectangle(tx, ty, tw, th), Game.Data.ActionCardObj(cardNr).Title, desc, -1, -1)
        If madeWithNewGfx Then
            ' MouseData 1 marks areas created from a composed vidcom picture.
            MouseData(MouseCounter) = 1
        End If
        If optMouseId > 0 Then
            MouseData2(MouseCounter) = optMouseId
        Else
            MouseData2(MouseCounter) = cardNr
        End If
    End Sub

    ''' <summary>
    ''' Handles a click in a fixed order: the right button does nothing, then tab rectangles, then
    ''' the popup (product 7 and up, left button only), and only after those the move to the next
    ''' page. Any return before the last part leaves pagenr unchanged.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim o As Integer
        Dim ReturnValue As New ScreenReturnClass()
        Dim lastpageValue As Integer = 9999999
        Dim myCinemSL As Integer = Game.HandyFunctionsObj.GetStringListByID(CInt(Game.Data.RuleVar(971)))
        ' Button 2 returns an empty result: no repaint and no page change.
        If b = 2 Then
            Return ReturnValue
        End If

        ' The hit test uses strict bounds, so a click on a tab's edge pixel misses it. A code
        ' below 1 swallows the click without advancing. Codes 101, 102 and 104 free the bitmaps
        ' and switch to screens 11, 16 and 24; other codes fall through to the page advance.
        If Not IsNothing(TabList) Then
            For o = 0 To TabList.Counter
                If x > TabList.Data1(o) And y > TabList.Data2(o) AndAlso x < TabList.Data1(o) + TabList.Data3(o) And y < TabList.Data2(o) + TabList.Data4(o) Then
                    If TabList.Data5(o) < 1 Then
                        Return ReturnValue
                    End If
                    If TabList.Data5(o) = 101 Then
                        ReturnValue.NewScreen = 11
                        ReturnValue.flag = True
                        unloadAnyStuff()
                        Return ReturnValue
                    End If
                    If TabList.Data5(o) = 102 Then
                        ReturnValue.NewScreen = 16
                        ReturnValue.flag = True
                        unloadAnyStuff()
                        Return ReturnValue
                    End If
                    If TabList.Data5(o) = 104 Then
                        ' Management mode is switched on in EditObj before screen 24 opens, the
                        ' same as the N key does in HandleKeyPress.
                        Game.EditObj.se1_ManagementMode = True
                        ReturnValue.NewScreen = 24
                        ReturnValue.flag = True
                        unloadAnyStuff()
                        Return ReturnValue
                    End If
                End If
            Next
        End If

        If Game.Data.Product >= 7 Then
            If udsActive And b = 1 Then
                ' With a button in the popup, a click inside its rectangle goes to the popup's
                ' first sub-part in local coordinates; a positive return value is the event ID of
                ' the pressed button.
                If udsContainsButton Then
                    If Not IsNothing(UdsWindow) Then
                        Dim value2 As Integer = 0
                        If x >= udsX And y >= udsY And x < udsX + udsW AndAlso y < udsY + udsH Then
                            value2 = UdsWindow.SubPartList(0).Click(x - udsX, y - udsY, b)
                        End If
                        ' A button fired, so the popup is closed and the event run. If the event
                        ' set new UDSpopupText, the page stays and the screen repaints with
                        ' udsNewEvent holding the ID. Otherwise value2 becomes -999, which lets
                        ' the click go on to the page advance below.
                        If value2 > 0 Then
                            If Not IsNothing(UdsWindow) Then
                                UdsWindow.Dispose()
                                UdsWindow = Nothing
                                UdsId = 0
                                udsActive = False
                                udsNewEvent = 0
                            End If

                            Game.EventRelatedObj.DoCheckSpecificEvent(value2, udsTv0, 0, 0, 0, 0, 0, 0, 0, False)
                            Dim strTempNext As String = Game.EditObj.UDSpopupText
                            Game.EditObj.UDSpopupText = ""
                            If strTempNext.Length > 0 Then
                                udsNewEvent = value2
                                ReturnValue.flag = True
                                Return ReturnValue


                            End If
                            value2 = -999
                        End If
                        ' Any value other than -999, such as 0 for a click outside the popup or on
                        ' a non-button part, ends the click here with the popup still open and no
                        ' repaint flag.
                        If value2 <> -999 Then
                            Return ReturnValue
                        End If
                        ' Reached only after the -999 marker. The popup is already Nothing at this
                        ' point, so these lines change nothing and the click goes on to advance
                        ' the page.
                        If Not IsNothing(UdsWindow) Then
                            UdsWindow.Dispose()
                            UdsWindow = Nothing
                            UdsId = 0
                            udsActive = False
                            udsNewEvent = 0
                        End If
                    End If
                Else
                    ' A popup without buttons is closed by any left click, and the same click then
                    ' advances the page.
                    If Not IsNothing(UdsWindow) Then
                        UdsWindow.Dispose()
                        UdsWindow = Nothing
                        UdsId = 0
                        udsActive = False
                        udsNewEvent = 0
                    End If
                End If

            End If
        End If


        ' Finds the smallest page number strictly above the current one. Example: pages 1, 3, 3
        ' and 8 with pagenr 3 give 8; repeated rows for one page count once. With no larger page
        ' the value stays 9999999.
        For i = 0 To Game.Data.StringListObj(myCinemSL).Length
            If Game.Data.StringListObj(myCinemSL).Data(i, 0) < lastpageValue AndAlso Game.Data.StringListObj(myCinemSL).Data(i, 0) > pagenr Then
                lastpageValue = Game.Data.StringListObj(myCinemSL).Data(i, 0)
            End If
        Next


        pagenr = lastpageValue
        ' Past the last page: the saved cursor comes back, the bitmaps are freed and control goes
        ' to screen 13 when TestEarlyCinematics is 1, otherwise to screen 11.
        If pagenr >= 9999999 Then
            Game.FormRef.Cursor = tempCursor
            If Game.EditObj.TestEarlyCinematics = 1 Then
                ReturnValue.NewScreen = 13
            Else
                ReturnValue.NewScreen = 11
            End If
            ReturnValue.flag = True
            unloadAnyStuff()
            Return ReturnValue

        Else
            ' firstRenderDone is cleared before loadPageStuff rebuilds fullBmp, the bmp slots and
            ' the mouse areas for the new page.
            firstRenderDone = False
            loadPageStuff(pagenr)
            ReturnValue.flag = True
            Return ReturnValue
        End If
    End Function

    ''' <summary>
    ''' Runs only for product 7 and up. It sets the form timer to 1 ms, so the handler is polled
    ''' often. It ends a timed page first, and otherwise raises the repaint flag whenever the blink
    ''' delay has passed.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim ReturnValue As New ScreenReturnClass()
        Dim nanc As Date
        Dim comparevalue As TimeSpan
        Dim comparevalue2 As TimeSpan

        Dim delayBetweenTextBlinks As Integer

        If Game.Data.Product < 7 Then
            Return ReturnValue
        End If


        ' Example: textSize 10 gives 1000 + 300 = 1300 ms between blinks.
        delayBetweenTextBlinks = 1000 + (textSize * 30)
        Game.FormRef.Timer1.Interval = 1
        nanc = Now()
        ' Elapsed time is measured as Milliseconds plus Seconds times 1000 of the TimeSpan; 1.25 s
        ' gives 250 + 1000 = 1250.
        comparevalue = nanc.Subtract(lastTime)

        If timerActive Then
            comparevalue2 = nanc.Subtract(timerStart)
            ' When the timed page runs out, the timer is switched off and any popup closed before
            ' a left click at (0, 0) is simulated. The page then advances, or the screen is left,
            ' by the same path as a real click.
            If comparevalue2.Milliseconds + (comparevalue2.Seconds * 1000) > timerMs Then

                timerActive = False
                If Not IsNothing(UdsWindow) Then
                    UdsWindow.Dispose()
                    UdsWindow = Nothing
                    UdsId = 0
                    udsActive = False
                    udsNewEvent = 0
                End If
                udsActive = False
                Return HandleMouseClick(0, 0, 1)


            End If
        End If


        ' Each blink resets lastTime, steps textRotateNumber and asks for a repaint; between
        ' blinks an empty result is returned.
        If comparevalue.Milliseconds + (comparevalue.Seconds * 1000) > delayBetweenTextBlinks Then
            lastTime = Now()
            textRotateNumber = textRotateNumber + 1
            ReturnValue.flag = True
            Return ReturnValue
        End If
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Key handling is ignored while a popup is active. Escape (27) leaves the screen, H (72) and N
    ''' (78) act as shortcuts only when a tab with code 102 or 104 exists, and space (32) advances
    ''' the page. Other keys do nothing.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim windowReturn As New WindowReturnClass()
        Dim ReturnValue As New ScreenReturnClass()
        Dim lastpageValue As Integer
        Dim i As Integer

        If udsActive Then
            Return ReturnValue
        End If



        Try
            ' Escape leaves the same way as going past the last page: the cursor is restored, the
            ' bitmaps are freed, and the next screen is 13 or 11 depending on TestEarlyCinematics.
            If nr = 27 Then
                'escape
                Game.FormRef.Cursor = tempCursor
                If Game.EditObj.TestEarlyCinematics = 1 Then
                    ReturnValue.NewScreen = 13
                Else
                    ReturnValue.NewScreen = 11
                End If
                ReturnValue.flag = True
                unloadAnyStuff()
                Return ReturnValue
            End If

            If Not IsNothing(TabList) Then
                ' The shortcut fires only if some TabList row carries the matching code, so a page
                ' without that tab ignores H and N.
                For i = 0 To TabList.Counter
                    If TabList.Data5(i) = 102 And nr = 72 Then
                        'setup
                        ReturnValue.NewScreen = 16
                        ReturnValue.flag = True
                        unloadAnyStuff()
                        Return ReturnValue
                    End If
                    If TabList.Data5(i) = 104 And nr = 78 Then
                        'setup 2
                        Game.EditObj.se1_ManagementMode = True
                        ReturnValue.NewScreen = 24
                        ReturnValue.flag = True
                        unloadAnyStuff()
                        Return ReturnValue
                    End If
                Next
            End If

            ' Space uses the same next-page search as a click, with an extra "> 0" test on each
            ' row's page number.
            If nr = 32 Then

                lastpageValue = 9999999
                Dim myCinemSL As Integer = Game.HandyFunctionsObj.GetStringListByID(CInt(Game.Data.RuleVar(971)))

                For i = 0 To Game.Data.StringListObj(myCinemSL).Length
                    If Game.Data.StringListObj(myCinemSL).Data(i, 0) > 0 And Game.Data.StringListObj(myCinemSL).Data(i, 0) < lastpageValue AndAlso Game.Data.StringListObj(myCinemSL).Data(i, 0) > pagenr Then
                        lastpageValue = Game.Data.StringListObj(myCinemSL).Data(i, 0)
                    End If
                Next

                pagenr = lastpageValue
                If pagenr >= 9999999 Then
                    Game.FormRef.Cursor = tempCursor
                    If Game.EditObj.TestEarlyCinematics = 1 Then
                        ReturnValue.NewScreen = 13
                    Else
                        ReturnValue.NewScreen = 11
                    End If
                    ReturnValue.flag = True
                    unloadAnyStuff()
                    Return ReturnValue
                Else
                    ' Unlike the click path, space also closes any open popup and clears udsActive
                    ' and udsNewEvent before the next page is loaded.
                    firstRenderDone = False
                    If Not IsNothing(UdsWindow) Then
                        UdsWindow.Dispose()
                        UdsWindow = Nothing
                    End If
                    udsActive = False
                    udsNewEvent = 0
                    loadPageStuff(pagenr)
                    ReturnValue.flag = True
                    Return ReturnValue
                End If


            End If


        Catch ex As Exception
        End Try


        ' Exceptions in key handling are swallowed. A page that fails to load is left as far as it
        ' got, and the next key goes on from it.
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Frees every bitmap this screen owns (fullBmp and all 20 bmp slots) and resets the scale flag
    ''' and fullBmpName. Each bitmap is checked for Nothing first, so a second call does nothing
    ''' further. It runs before every screen switch and at the start of every page load.
    ''' </summary>
    Sub unloadAnyStuff()
        Dim i As Integer
        fullBmpCenterScale = False


        If Not IsNothing(fullBmp) Then
            fullBmp.Dispose()
            fullBmp = Nothing
        End If

        For i = 0 To 19
            If Not IsNothing(bmp(i)) Then
                bmp(i).Dispose()
                bmp(i) = Nothing
            End If
        Next
        fullBmpName = ""
    End Sub

    ''' <summary>
    ''' Rebuilds the current page: it clears the mouse areas and frees the old bitmaps, loads the
    ''' main picture from kind-1 rows and loads kind-2 rows into bmp slots. Rows are matched against
    ''' the field pagenr, which is what every caller in this class passes as nr.
    ''' </summary>
    Sub loadPageStuff(ByVal nr As Integer)
        Dim path As String = Game.AppPath & "graphics/"
        Dim s As String
        Dim j, k As Integer
        Dim num As Integer
        fullBmpName = ""

        ' ClearMouse comes first so tooltip areas from the previous page, card tooltips included,
        ' are gone before the new composition registers its own.
        ClearMouse()

        unloadAnyStuff()


        num = 0
        Dim myCinemSL As Integer = Game.HandyFunctionsObj.GetStringListByID(CInt(Game.Data.RuleVar(971)))

        ReDim bmpLink(Game.Data.StringListObj(myCinemSL).Length)

        ' A list narrower than 10 gets one extra column named "New Col" before column 10 is read
        ' in the loop below.
        If Game.Data.StringListObj(myCinemSL).Width < 10 Then
            Game.Data.StringListObj(myCinemSL).AddCol(Game.Data.StringListObj(myCinemSL).Width, "New Col")
        End If
        Dim madeWithNewGfx As Boolean = Game.HandyFunctionsObj.useNewGfxVidcom("", -1)

        For j = 0 To Game.Data.StringListObj(myCinemSL).Length
            ' For each kind-1 row of the page, column 1 equal to 3 turns on centred scaling.
            ' Column 10 equal to 1, together with new vidcom graphics in use, asks for a composed
            ' picture. If a page has several kind-1 rows, each load replaces fullBmp and the last
            ' one wins.
            If Val(Game.Data.StringListObj(myCinemSL).Data(j, 3)) = 1 AndAlso Val(Game.Data.StringListObj(myCinemSL).Data(j, 0)) = pagenr Then

                s = path & Game.Data.StringListObj(myCinemSL).Data(j, 2)

                fullBmpCenterScale = False
                If Val(Game.Data.StringListObj(myCinemSL).Data(j, 1)) = 3 Then
                    fullBmpCenterScale = True
                End If
                If Val(Game.Data.StringListObj(myCinemSL).Data(j, 10)) = 1 And madeWithNewGfx Then
                    loadSpecificFullBmp(s, True)
                Else
                    loadSpecificFullBmp(s, False)
                End If

            End If
        Next


        ' Kind-2 rows take slots in row order, with column 1 as the render mode. Example: rows 4
        ' and 9 on the page give bmpLink(4) = 0 and bmpLink(9) = 1, and every other row gets -1.
        ' The num < 19 test stops at 19 pictures.
        For j = 0 To Game.Data.StringListObj(myCinemSL).Length
            bmpLink(j) = -1
            If Val(Game.Data.StringListObj(myCinemSL).Data(j, 3) = 2) And (num < 19) AndAlso Val(Game.Data.StringListObj(myCinemSL).Data(j, 0)) = pagenr Then
                k = Val(Game.Data.StringListObj(myCinemSL).Data(j, 1))
                s = path & Game.Data.StringListObj(myCinemSL).Data(j, 2)
                loadSpecificBmp(s, num, k)
                bmpLink(j) = num
                num = num + 1
            End If

        Next


    End Sub

    ''' <summary>
    ''' Loads one picture file into a bmp slot, disposing any bitmap already there. Render mode 1
    ''' turns the copy gray with ModifyColorOfBitmapToGrayHighSpeed. A missing file makes the
    ''' FileStream constructor throw, and this method does not catch it.
    ''' </summary>
    Sub loadSpecificBmp(ByVal s As String, ByVal slot As Integer, Optional ByVal specialRenderMode As Integer = -1)
        Dim b, tempbmp As Bitmap
        Dim graphics1 As Graphics

        If Not IsNothing(bmp(slot)) Then
            bmp(slot).Dispose()
            bmp(slot) = Nothing
        End If

        s = BitmapStore.FileNameOverride(s)
        Dim fileStream2 As System.IO.FileStream = New System.IO.FileStream(s, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        tempbmp = Image.FromStream(fileStream2)
        ' GDI+ needs the source stream to stay open while an image read with Image.FromStream is
        ' in use. Drawing it into a new 32bpp premultiplied ARGB bitmap detaches the picture, so
        ' the stream and the temporary image can be closed below.
        b = New Bitmap(tempbmp.Width, tempbmp.Height, Imaging.PixelFormat.Format32bppPArgb)
        graphics1 = Graphics.FromImage(b)
        graphics1.DrawImage(tempbmp, New Rectangle(0, 0, tempbmp.Width, tempbmp.Height))

        If specialRenderMode = 1 Then
            DrawMod.ModifyColorOfBitmapToGrayHighSpeed(b, 255)
        End If

        graphics1.Dispose()
        graphics1 = Nothing
        ' The resolution is set to the screen's DPIx and DPIy so later DrawImage calls do not
        ' rescale the picture by DPI.
        b.SetResolution(DPIx, DPIy)

        fileStream2.Close()
        fileStream2.Dispose()
        fileStream2 = Nothing
        tempbmp.Dispose()
        tempbmp = Nothing

        bmp(slot) = b

    End Sub

    ''' <summary>
    ''' Rewrites every pixel to pure green at the brightness of its strongest channel, keeping
    ''' alpha. Example: (A 255, R 200, G 50, B 100) becomes (255, 0, 200, 0). It works per pixel
    ''' with GetPixel and SetPixel, and the Graphics argument is not read.
    ''' </summary>
    Public Sub SpecialRenderMode1(ByRef g As Graphics, ByRef b As Bitmap)
        'making dark borders

        Dim col As Color
        Dim h, v As Integer, mydata As Integer
        Dim a As Integer

        For v = 0 To b.Height - 1
            For h = 0 To b.Width - 1
                col = b.GetPixel(h, v)
                mydata = Math.Max(col.B, Math.Max(col.R, col.G))
                a = col.A

                b.SetPixel(h, v, Color.FromArgb(a, 0, mydata, 0))


            Next
        Next
    End Sub

    ''' <summary>
    ''' Does the same green rewrite as SpecialRenderMode1 and also makes a 20-pixel frame fully
    ''' transparent. Example: in a 100-pixel-wide bitmap, columns 0 to 19 and 80 to 99 get alpha 0,
    ''' and rows are treated the same way by height.
    ''' </summary>
    Public Sub SpecialRenderMode2(ByRef g As Graphics, ByRef b As Bitmap)
        'transparent border

        Dim col As Color
        Dim h, v As Integer, mydata As Integer
        Dim a As Integer
        Dim maxH As Integer = b.Width - 1
        Dim maxV As Integer = b.Height - 1

        For v = 0 To maxV
            For h = 0 To maxH
                col = b.GetPixel(h, v)
                mydata = Math.Max(col.B, Math.Max(col.R, col.G))
                a = col.A

                If h < 20 Or h > maxH - 20 Or v < 20 Or v > maxV - 20 Then
                    a = 0
                Else
                    a = a
                End If


                b.SetPixel(h, v, Color.FromArgb(a, 0, mydata, 0))


            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns a zone ID for a character from list 196, or 0 when none is found; callers treat
    ''' values of 0 or below as no zone. Column 6 gives a link type and column 7 a link value, and
    ''' column 5 seeds ul.
    ''' </summary>
    Function GetLeaderZone(ByVal charID As Integer) As Integer
        Dim lib1 As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim ret, ut, ul As Integer
        Dim dv0 As Integer = Val(Game.Data.StringListObj(lib1).GetData(9, charID, 6))
        Dim dv1 As Integer = Val(Game.Data.StringListObj(lib1).GetData(9, charID, 7))
        ul = Val(Game.Data.StringListObj(lib1).GetData(9, charID, 5))


        ' Link type 6 with a positive value is followed one step to another character's row, and
        ' that row's type and value are used instead; the chain is not followed further.
        If dv0 = 6 And dv1 > 0 Then

            dv0 = Val(Game.Data.StringListObj(lib1).GetData(9, dv1, 6))
            dv1 = Val(Game.Data.StringListObj(lib1).GetData(9, dv1, 7))
        End If


        If dv0 > 0 Then
            ' Types 2, 3 and 4 name a historical unit. If that unit is on the map, the zone is the
            ' "zones" library variable of the hex it stands on, and a hex value of 0 or below
            ' falls through to 0.
            If dv0 = 2 Or dv0 = 3 Or dv0 = 4 Then
                ut = Game.HandyFunctionsObj.GetHistoricalUnitByID(dv1)
                If ut > -1 Then
                    ul = Game.HandyFunctionsObj.GetUnitByHistorical(ut)
                    If ul > -1 Then
                        Dim lib2 As Integer = Game.Data.FindLibVar("zones", "SE_Data")
                        ret = Game.Data.MapObj(0).HexObj(Game.Data.UnitObj(ul).X, Game.Data.UnitObj(ul).Y).GetHexLibVarValue(lib2)
                        If ret > 0 Then
                            Return ret
                        End If
                    End If
                End If
            Else
                ' Type 10 stores the zone ID directly as the link value.
                If dv0 = 10 Then
                    If dv1 > 0 Then
                        Return dv1
                    End If
                Else
                    ' Any other positive type uses the column 5 value still held in ul. Column 12
                    ' of that entry in the regimes list gives a location, and list 123 turns that
                    ' location into a zone ID.
                    Dim lib5 As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))  ' 1 = locs
                    Dim lib6 As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))  ' 1=Regimes
                    ut = Val(Game.Data.StringListObj(lib6).GetData(0, ul, 12))
                    ul = Val(Game.Data.StringListObj(lib5).GetData(6, ut, 0))
                    If ul > 0 Then
                        Return ul
                    End If
                End If
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Builds fullBmp from vidcom layers when a vidcom collection exists for the file's base name,
    ''' and returns False so the caller falls back to the plain file otherwise. It first gathers
    ''' context values for the page, then picks one base layer, adds matching top layers and draws
    ''' them all into a 1920x1080 bitmap.
    ''' </summary>
    Public Function loadSpecificFullBmp_NEWGFX(s As String) As Boolean
        Dim origs As String = ""


        Dim t As Integer = 1
        Dim lastf As Integer = 1
        Dim lastfPos As Integer = 0
        ' Finds the position of the last "/" in s. Example: "C:/game/graphics/cine/intro5.jpg"
        ' gives the slash before "intro5.jpg", and the name used below is "intro5". A path without
        ' any "/" returns False.
        Do While t = 1
            t = 0
            lastf = InStr(lastf + 1, s, "/")
            If lastf > 0 Then
                lastfPos = lastf
                t = 1
            End If

        Loop
        If lastfPos < 1 Then
            Return False
        End If

        Dim s2 As String = Mid(s, lastfPos + 1)
        Dim lastf2 As Integer = InStr(s2, ".")
        Dim firstpart As String = Mid(s2, 1, lastf2 - 1)
        origs = firstpart


        ' No vidcom object for the name, or one with no files (fileCounter -1), returns False so
        ' loadSpecificFullBmp loads the plain picture instead.
        Dim tvc As SeNewGfxVidcomClass = Game.CustomBitmapObj.GetVidcomObj(origs)

        If IsNothing(tvc) Then
            Return False
        End If
        If tvc.fileCounter = -1 Then
            Return False
        End If

        Dim cinemSL As Integer = Game.HandyFunctionsObj.GetStringListByID(CInt(Game.Data.RuleVar(971))) '   SE_Data/cinematics
        Dim tvc_legacy As New SimpleStringList

        ' Context values come from this page's rows of kind 101 to 199: the row kind becomes the
        ' key and column 8 the value, for example a kind-104 row with 37 in column 8 gives key 104
        ' = 37. The blocks below fill in missing keys from others, and their order matters because
        ' later blocks read keys set by earlier ones.
        For i = 0 To Game.Data.StringListObj(cinemSL).Length
            If Val(Game.Data.StringListObj(cinemSL).Data(i, 3)) >= 101 And Val(Game.Data.StringListObj(cinemSL).Data(i, 3)) <= 199 AndAlso Val(Game.Data.StringListObj(cinemSL).Data(i, 0)) = pagenr Then
                tvc_legacy.Add(CInt(Val(Game.Data.StringListObj(cinemSL).Data(i, 3))), Val(Game.Data.StringListObj(cinemSL).Data(i, 8)), 0, 0, 0, 0, 0, True, False)
            End If
        Next


        ' Key 112 without key 103 fills key 113 from column 1 of its entry in list 148, when that
        ' value is not negative.
        If tvc_legacy.FindNr(103, -1, -1, -1, -1, -1) = -1 And tvc_legacy.FindNr(112, -1, -1, -1, -1, -1) > -1 Then
            Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))   'Economy. 1 = standard resource upgrades
            Dim restype As Integer = Val(Game.Data.StringListObj(libA).GetData(9, tvc_legacy.FindWeightById(112), 1))   ' resource-type
            If restype > -1 Then
                tvc_legacy.Add(113, restype, 0, 0, 0, 0, 0, True, False)
            End If
        End If


        ' Key 112 also fills a missing key 101 from column 0 of the same list 148 entry; this runs
        ' before key 102 is derived, so 102 can be based on it.
        If tvc_legacy.FindNr(101, -1, -1, -1, -1, -1) = -1 And tvc_legacy.FindNr(112, -1, -1, -1, -1, -1) > -1 Then
            Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))   'Economy. 1 = standard resource upgrades
            Dim restype As Integer = Val(Game.Data.StringListObj(libA).GetData(9, tvc_legacy.FindWeightById(112), 0))    ' regime-ID
            If restype > -1 Then
                tvc_legacy.Add(101, restype, 0, 0, 0, 0, 0, True, False)
            End If
        End If
        ' Key 103 without key 113 fills key 113 from column 14 of its entry in list 144; blocks
        ' that draw or test asset2 use this value.
        If tvc_legacy.FindNr(103, -1, -1, -1, -1, -1) > -1 And tvc_legacy.FindNr(113, -1, -1, -1, -1, -1) = -1 Then
            Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))   'Special buildings
            Dim restype As Integer = Val(Game.Data.StringListObj(libA).GetData(0, tvc_legacy.FindWeightById(103), 14))
            If restype > -1 Then
                tvc_legacy.Add(113, restype, 0, 0, 0, 0, 0, True, False)
            End If
        End If

        ' A leader in key 104 gives key 101 through GetLeaderZone when no zone is known yet; a 0
        ' result is stored as it is.
        If tvc_legacy.FindNr(101, -1, -1, -1, -1, -1) = -1 And tvc_legacy.FindNr(104, -1, -1, -1, -1, -1) > -1 Then
            tvc_legacy.Add(101, GetLeaderZone(tvc_legacy.FindWeightById(104)), 0, 0, 0, 0, 0, True, False)
        End If

        ' Key 102, when missing, is taken from column 8 of the zone's entry in list 123. If no
        ' zone is known, it falls back to the ID of the regime whose turn it is, so after this
        ' block key 102 is always present.
        If tvc_legacy.FindNr(102, -1, -1, -1, -1, -1) = -1 Then
            If tvc_legacy.FindNr(101, -1, -1, -1, -1, -1) > -1 Then
                Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))  ' 1 = locs
                Dim regimHome As Integer = Val(Game.Data.StringListObj(libA).GetData(0, tvc_legacy.FindWeightById(101), 8))    ' regime-HOME

                tvc_legacy.Add(102, regimHome, 0, 0, 0, 0, 0, True, False)
            Else
                tvc_legacy.Add(102, Game.Data.RegimeObj(Game.Data.Turn).id, 0, 0, 0, 0, 0, True, False)
            End If
        End If

        ' If still no zone is known, the zone is taken from the capital of regime key 102: column
        ' 12 in the regimes list, then list 123. It is stored only when positive.
        If tvc_legacy.FindNr(101, -1, -1, -1, -1, -1) = -1 And tvc_legacy.FindNr(102, -1, -1, -1, -1, -1) > -1 Then
            Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))  ' 1 = locs
            Dim libB As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))  ' 1=Regimes
            Dim regimeCapital As Integer = Val(Game.Data.StringListObj(libB).GetData(0, tvc_legacy.FindWeightById(102), 12))
            Dim regimeZone As Integer = Val(Game.Data.StringListObj(libA).GetData(6, regimeCapital, 0))
            If regimeZone > 0 Then
                tvc_legacy.Add(101, regimeZone, 0, 0, 0, 0, 0, True, False)
            End If
        End If

        'uds2 getting coords
        If tvc_legacy.FindNr(101, -1, -1, -1, -1, -1) > -1 And tvc_legacy.FindNr(109, -1, -1, -1, -1, -1) = -1 And tvc_legacy.FindNr(110, -1, -1, -1, -1, -1) = -1 Then
            Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))  ' 1 = locs
            Dim zoneX, zoneY As Integer
            Dim id2 As Integer = Val(Game.Data.StringListObj(libA).GetData(0, tvc_legacy.FindWeightById(101), 6))

            Dim lc As Integer = Game.HandyFunctionsObj.GetLocationByID(id2)
            If lc > -1 Then
                tvc_legacy.Add(109, Game.Data.LocObj(lc).X, 0, 0, 0, 0, 0, True, False)
                tvc_legacy.Add(110, Game.Data.LocObj(lc).Y, 0, 0, 0, 0, 0, True, False)
            Else
                zoneX = Val(Game.Data.StringListObj(libA).GetData(6, id2, 10))
                zoneY = Val(Game.Data.StringListObj(libA).GetData(6, id2, 11))
                If zoneX > 0 And zoneY > 0 Then
                    tvc_legacy.Add(109, zoneX, 0, 0, 0, 0, 0, True, False)
                    tvc_legacy.Add(110, zoneY, 0, 0, 0, 0, 0, True, False)
                End If

            End If

        End If


        ' Key 117 comes from regime key 102: its column 2 gives an SF type, and that type's column
        ' 1 in list 306 gives the value, stored only when positive.
        If tvc_legacy.FindNr(117, -1, -1, -1, -1, -1) = -1 And tvc_legacy.FindNr(102, -1, -1, -1, -1, -1) > -1 Then
            Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))     '1=Regimes
            Dim libB As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))  '1=SF types
            Dim sfType As Integer = Val(Game.Data.StringListObj(libA).GetData(0, tvc_legacy.FindWeightById(102), 2))
            If sfType > 0 Then
                Dim cgNeeded As Integer = Val(Game.Data.StringListObj(libB).GetData(0, sfType, 1))
                If cgNeeded > 0 Then
                    tvc_legacy.Add(117, cgNeeded, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        End If

        ' Key 108 comes from decision key 107 through column 1 of list 228, when positive.
        If tvc_legacy.FindNr(108, -1, -1, -1, -1, -1) = -1 And tvc_legacy.FindNr(107, -1, -1, -1, -1, -1) > -1 Then
            Dim [lib] As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 228, 0, 0))  ' event-decisions
            Dim decision As Integer = Val(Game.Data.StringListObj([lib]).GetData(0, tvc_legacy.FindWeightById(107), 1))

            If decision > 0 Then
                ' asset2 will be used with sf
                tvc_legacy.Add(108, decision, 0, 0, 0, 0, 0, True, False)

            End If
        End If

        ' For normal users the random generator is seeded from game state, so the same page in the
        ' same turn and round picks the same layers. Example: GameID 1000 and Turn 3 give
        ' CInt(1000 / 5) = 200; a 40-character path starting with a letter adds 40 + 0; Round 7
        ' with RegimeCounter 4 adds 42, for a seed of 282.
        Dim r As New Random()
        Dim len1 As Integer

        If Game.UserDebugger Or Game.SuperAdminRights Then
            'do nothing
        Else
            len1 = CInt(Game.Data.GameID / (2 + Game.Data.Turn)) + s.Length + CInt(Val(s)) + (Game.Data.Round * (Game.Data.RegimeCounter + 2))

            r = New Random(len1)
        End If
        Dim slb As New SimpleList

        Dim skipcounter_id As Integer = 0
        Dim skipcounter_w As Integer = 0
        Dim skipcounter_z As Integer = 0
        Dim skipcounter_y As Integer = 0
        Dim w, z, id As Integer
        With tvc
            For i = 0 To .fileCounter

                ' Only fileType 1 files can be the base picture. Files with a variable list must
                ' pass CheckVidcomVars; files without one always take part, with a weight from 1
                ' to 100.
                If .fileType(i) = 1 Then    'base or cluster gfx

                    If Not IsNothing(.fileVars(i)) Then
                        If CheckVidcomVars(tvc, i, False, tvc_legacy) Then

                            Dim sf1 As Integer = .fileVars(i).FindNr("w", -1, -1, -1, -1, -1)
                            ' The weight is random from 1 to 100, or comes from a "w" variable W
                            ' as ceil(W * 0.1) plus a random 1 to ceil(W * 0.9) - 1. Example: W =
                            ' 50 gives 5 + 1..44, that is 6 to 49.
                            w = r.Next(1, 101)
                            Dim w_softLimited As Integer = w

                            If sf1 > -1 Then
                                w = .fileVars(i).Weight(sf1)
                                w = Math.Ceiling(w * 0.1) + Math.Ceiling(r.Next(1, Math.Ceiling(w * 0.9)))
                            End If


                            ' Vidcom preferences place each collection in a tier by adding an
                            ' offset. A collection absent from the preferences, or with a value of
                            ' 0 or less, adds 100000000. Values 1 to 4 add 100000, values 5 to 8
                            ' add nothing, and 9 or more set the weight to 0. The skipcounters
                            ' count each tier; without preferences no counter moves.
                            If Not IsNothing(Game.EditObj.se1_vidcomPrefs) Then
                                Dim cont As Integer = Game.EditObj.se1_vidcomPrefs.FindWeightById(tvc.fileCollection(i))
                                If Game.EditObj.se1_vidcomPrefs.FindNr(tvc.fileCollection(i), -1, -1, -1, -1, -1) > -1 Then
                                    If cont <= 0 Then
                                        w = w + 100000000
                                        w_softLimited = w_softLimited + 100000000
                                        skipcounter_id = skipcounter_id + 1
                                    ElseIf cont <= 4 Then
                                        w = w + 100000
                                        w_softLimited = w_softLimited + 100000
                                        skipcounter_w = skipcounter_w + 1
                                    ElseIf cont <= 8 Then
                                        w = w
                                        w_softLimited = w_softLimited
                                        skipcounter_z = skipcounter_z + 1
                                    ElseIf cont < 99 Then
                                        w = 0
                                        w_softLimited = 0
                                        skipcounter_y = skipcounter_y + 1
                                    Else
                                        w = 0
                                        w_softLimited = 0
                                        skipcounter_y = skipcounter_y + 1
                                    End If
                                Else
                                    w = w + 100000000
                                    w_softLimited = w_softLimited + 100000000
                                    skipcounter_id = skipcounter_id + 1
                                End If
                            End If

                            ' Base entries are added with 1 in the fourth argument, which later
                            ' code reads as Data2 = 1 to tell the base from top layers. The capped
                            ' weight goes into Data5 for the sort below.
                            slb.Add(i, w, 0, 1, 0, 0, w_softLimited, True, False)
                        End If
                    Else
                        w = r.Next(1, 101)

                        If Not IsNothing(Game.EditObj.se1_vidcomPrefs) Then
                            Dim cont As Integer = Game.EditObj.se1_vidcomPrefs.FindWeightById(tvc.fileCollection(i))
                            If Game.EditObj.se1_vidcomPrefs.FindNr(tvc.fileCollection(i), -1, -1, -1, -1, -1) > -1 Then
                                If cont <= 0 Then
                                    w = w + 100000000
                                    skipcounter_id = skipcounter_id + 1
                                ElseIf cont <= 4 Then
                                    w = w + 100000
                                    skipcounter_w = skipcounter_w + 1
                                ElseIf cont <= 8 Then
                                    w = w
                                    skipcounter_z = skipcounter_z + 1
                                ElseIf cont < 99 Then
                                    w = 0
                                    skipcounter_y = skipcounter_y + 1
                                Else
                                    w = 0
                                    skipcounter_y = skipcounter_y + 1
                                End If
                            Else
                                skipcounter_id = skipcounter_id + 1
                                w = w + 100000000
                            End If
                        End If


                        slb.Add(i, w, 0, 1, 0, 0, w, True, False)     'full random vidcom if no var-file
                    End If

                End If
            Next

            ' Tiers are pruned from the bottom up, and a lower tier is dropped only when a higher
            ' one has entries. Example: counts y 2, z 1, id 1 first drop the zero weights, then
            ' everything below 100000. The last step is skipped because the w count is 0.
            If skipcounter_y > 0 And skipcounter_z + skipcounter_w + skipcounter_id > 0 Then
                For i = slb.Counter To 0 Step -1
                    If slb.Weight(i) = 0 Then
                        slb.RemoveNr(i)
                    End If
                Next
            End If

            If skipcounter_z > 0 And skipcounter_w + skipcounter_id > 0 Then
                For i = slb.Counter To 0 Step -1
                    If slb.Weight(i) < 100000 Then
                        slb.RemoveNr(i)
                    End If
                Next
            End If


            If skipcounter_w > 0 And skipcounter_id > 0 Then
                For i = slb.Counter To 0 Step -1
                    If slb.Weight(i) < 100000000 Then
                        slb.RemoveNr(i)
                    End If
                Next
            End If

            ' After sorting on Data5, every entry whose collection differs from that of the entry
            ' at index 0 is removed, so all remaining candidates share one collection.
            slb.SortOnData5()
            If slb.Counter > 0 Then
                Dim lastCollectionName As String = .fileCollection(slb.Id(0))
                For i = slb.Counter To 1 Step -1
                    If .fileCollection(slb.Id(i)) <> lastCollectionName Then
                        slb.RemoveNr(i)
                    End If
                Next

            End If

            slb.ReverseSortHighSpeed(False)

            ' Each candidate gets its "z" variable in Data5, or 0, and its "id" variable in Data1.
            ' Without an id, Data1 becomes 1000000 plus its position, so the id rules below never
            ' match it by accident.
            For i = 0 To slb.Counter
                slb.Data5(i) = 0   ' main z
                If Not IsNothing(.fileVars(slb.Id(i))) Then
                    Dim tempNr As Integer = slb.Id(i)
                    Dim mainLimit As Integer = 0
                    If Not IsNothing(.fileVars(tempNr)) Then
                        mainLimit = .fileVars(tempNr).FindWeightById("z")
                    End If

                    If mainLimit > 0 Then
                        slb.Data5(i) = mainLimit
                    End If

                    mainLimit = 0
                    If Not IsNothing(.fileVars(tempNr)) Then
                        mainLimit = .fileVars(tempNr).FindWeightById("id")
                    End If
                    If mainLimit > 0 Then
                        slb.Data1(i) = mainLimit
                    Else
                        slb.Data1(i) = 1000000 + i

                    End If
                End If
            Next
            slb.SortOnData5()

            ' Walking from the end, a candidate is removed if an earlier entry carries its "exid"
            ' or its own "id", or if no earlier entry carries its "wid". Lower indices set the
            ' precedence, and removing at i leaves the indices below i unchanged.
            For i = slb.Counter To 0 Step -1 'Sort out unclear exid / wid

                If Not IsNothing(.fileVars(slb.Id(i))) Then
                    Dim tempNr As Integer = slb.Id(i)
                    Dim mainLimit As Integer
                    Dim remStatus As Boolean = False
                    mainLimit = .fileVars(tempNr).FindWeightById("exid")
                    If mainLimit > 0 Then
                        Dim mainLimit2 As Integer = slb.FindNr(-1, mainLimit, -1, -1, -1, -1)
                        If mainLimit2 > -1 And mainLimit2 < i Then
                            remStatus = True
                        End If
                    End If

                    mainLimit = .fileVars(tempNr).FindWeightById("wid")
                    If mainLimit > 0 Then
                        Dim mainLimit2 As Integer = slb.FindNr(-1, mainLimit, -1, -1, -1, -1)
                        If mainLimit2 = -1 Or mainLimit2 > i Then
                            remStatus = True
                        End If
                    End If

                    mainLimit = .fileVars(tempNr).FindWeightById("id")
                    If mainLimit > 0 Then
                        Dim mainLimit2 As Integer = slb.FindNr(-1, mainLimit, -1, -1, -1, -1)
                        If mainLimit2 > -1 And mainLimit2 < i And mainLimit2 <> i Then
                            remStatus = True
                        End If
                    End If


                    If remStatus Then
                        slb.RemoveNr(i)
                    End If


                End If

            Next

            ' No base candidate left means no picture can be built; False sends the caller to the
            ' plain file.
            If slb.Counter = -1 Then
                Return False    'no more file options - end
            End If


            ' Only the first candidate is kept as the base. Its Data1 is remembered in exid so top
            ' layers can exclude or require it.
            For i = slb.Counter To 1 Step -1
                slb.RemoveNr(i)
            Next

            Dim latestB As Integer = slb.Id(0)  'ID mostly needed for text-layers
            Dim exid As Integer = slb.Data1(0)
            Dim highestID As Integer = latestB

            Dim bc As Integer = highestID
            Dim filename As String = .fileCollection(bc)
            For i = 0 To .fileCounter
                ' Top layers are fileType 2 files of the same collection as the base. They pass
                ' the same variable check and get weights the same way, but carry Data2 0.
                If .fileType(i) = 2 And .fileCollection(i) = filename Then     ' top-layers are only version/variation dependent
                    If Not IsNothing(.fileVars(i)) Then
                        If CheckVidcomVars(tvc, i, False, tvc_legacy) Then

                            Dim sf1 As Integer = .fileVars(i).FindNr("w", -1, -1, -1, -1, -1)
                            w = r.Next(1, 101)

                            If sf1 > -1 Then
                                w = .fileVars(i).Weight(sf1)
                                w = Math.Ceiling(w * 0.1) + Math.Ceiling(r.Next(1, Math.Ceiling(w * 0.9)))
                            End If

                            slb.Add(i, w, 0, 0, 0, 0, 0, True, False)
                        End If
                    Else
                        w = r.Next(1, 101)

                        slb.Add(i, w, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next

            ' The base's weight is raised to 9999999 so the reverse sort keeps it at index 0 while
            ' z and id are assigned to the other entries from index 1.
            slb.Weight(0) = 9999999

            slb.ReverseSortHighSpeed(False)


            For i = 1 To slb.Counter
                Dim tempNr As Integer = slb.Id(i)
                Dim mainLimit As Integer = 0
                If Not IsNothing(.fileVars(tempNr)) Then
                    mainLimit = .fileVars(tempNr).FindWeightById("z")
                End If
                If mainLimit > 0 Then
                    slb.Data5(i) = mainLimit
                End If

                mainLimit = 0
                If Not IsNothing(.fileVars(tempNr)) Then
                    mainLimit = .fileVars(tempNr).FindWeightById("id")
                End If
                If mainLimit > 0 Then
                    slb.Data1(i) = mainLimit
                Else
                    slb.Data1(i) = 1000000 + i
                End If
            Next

            ' The base's weight is set back to -1 before the Data5 sort. From here on the base may
            ' be at any index, and the Data2 < 1 test keeps the rules below from removing it.
            slb.Weight(0) = -1

            slb.SortOnData5()

            ' The same exid, wid and id rules apply to top layers, measured against the chosen
            ' base as well. An exid equal to the base's id removes the layer, and a wid equal to
            ' it keeps the layer even when no earlier entry matches.
            For i = slb.Counter To 1 Step -1

                Dim tempNr As Integer = slb.Id(i)
                If Not IsNothing(.fileVars(tempNr)) And slb.Data2(i) < 1 Then
                    Dim mainLimit As Integer
                    mainLimit = .fileVars(tempNr).FindWeightById("exid")
                    Dim remStatus As Boolean = False
                    If mainLimit > 0 Then
                        Dim mainLimit2 As Integer = slb.FindNr(-1, mainLimit, -1, -1, -1, -1)
                        If (mainLimit2 > -1 And mainLimit2 < i) Or (mainLimit = exid) Then
                            remStatus = True
                        End If
                    End If

                    mainLimit = .fileVars(tempNr).FindWeightById("wid")
                    If mainLimit > 0 Then
                        Dim mainLimit2 As Integer = slb.FindNr(-1, mainLimit, -1, -1, -1, -1)
                        If (mainLimit2 = -1 Or mainLimit2 > i) And Not (mainLimit = exid) Then
                            remStatus = True
                        End If
                    End If


                    mainLimit = .fileVars(tempNr).FindWeightById("id")
                    If mainLimit > 0 Then
                        Dim mainLimit2 As Integer = slb.FindNr(-1, mainLimit, -1, -1, -1, -1)
                        If mainLimit2 > -1 And mainLimit2 < i And mainLimit2 <> i Then
                            remStatus = True
                        End If
                    End If
                    If remStatus Then
                        slb.RemoveNr(i)
                    End If
                End If

            Next


            ' Drawing order: the base gets weight 0 and every other layer 100 plus its z. Example:
            ' z values 5 and 2 give 105 and 102. SortHighSpeed then orders the list and the loop
            ' below draws index by index.
            For i = 0 To slb.Counter
                If slb.Data2(i) = 1 Then        'Chosen by variations
                    slb.Weight(i) = 0
                Else
                    slb.Weight(i) = 100 + slb.Data5(i)
                End If

            Next

            slb.SortHighSpeed()


            If Not IsNothing(fullBmp) Then
                fullBmp.Dispose()
                fullBmp = Nothing
            End If

            ' Every composed page is 1920x1080 in premultiplied ARGB, whatever size the layer
            ' files are.
            Dim b As New Bitmap(1920, 1080, Imaging.PixelFormat.Format32bppPArgb)
            Dim g As Graphics = Graphics.FromImage(b)

            Dim tbmp2 As Bitmap
            Dim stream1 As System.IO.FileStream
            Dim myHeroFrames As Integer
            Dim usebasegraphic As Boolean
            Dim h As Integer
            Dim colorMode As Integer
            Dim corners() As PointF
            Dim newRect As Rectangle

            For i = 0 To slb.Counter

                fullBmpName = .fileName(slb.Id(i))
                fullBmpName = BitmapStore.FileNameOverride(fullBmpName)
                usebasegraphic = True

                Dim tempNr As Integer = slb.Id(i)

                Dim bodyW As Integer = 200
                Dim bodyH As Integer = 280

                Dim myVictoryRegime As Integer = Game.Data.RegimeObj(Game.Data.Turn).id

                Dim myVictoryPlayer As Integer = Game.HandyFunctionsObj.GetRegimeByID(myVictoryRegime)

                ' A positive "dyn" variable means the layer is drawn from game data instead of its
                ' file, so no file is opened for it.
                If Not IsNothing(.fileVars(tempNr)) Then
                    myHeroFrames = .fileVars(tempNr).FindWeightById("dyn")
                    If myHeroFrames > 0 Then
                        usebasegraphic = False
                    End If
                End If


                If usebasegraphic Then
                    Try
                        ' File layers are looked for in graphicsAlt first and then in graphics; if
                        ' neither opens, the second FileStream exception leaves this method.
                        stream1 = New System.IO.FileStream(Game.AppPath & "graphicsAlt/" & fullBmpName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                    Catch ex As Exception
                        stream1 = New System.IO.FileStream(Game.AppPath & "graphics/" & fullBmpName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                    End Try

                    tbmp2 = Image.FromStream(stream1)
                End If


                ' dyn 11 to 14 show one of the current regime's leaders from list 196, taken from
                ' rows whose column 5 is the regime ID and whose column 6 is positive, ranked by
                ' column 34. The pick is index dyn - 11, capped at the last leader: with two
                ' leaders, dyn 14 picks index 1.
                If myHeroFrames >= 11 And myHeroFrames <= 14 Then
                    '   Hero-Portraits
                    Dim leaderLib As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
                    id = -1
                    h = 0
                    Dim rList As New SimpleList
                    For j = 0 To Game.Data.StringListObj(leaderLib).Length
                        h = Val(Game.Data.StringListObj(leaderLib).Data(j, 5))
                        If h = myVictoryRegime Then
                            Dim charID As Integer = Val(Game.Data.StringListObj(leaderLib).Data(j, 6))
                            If charID > 0 Then
                                Dim somethingPriority As Integer = Val(Game.Data.StringListObj(leaderLib).Data(j, 34)) ' Prio
                                id = Val(Game.Data.StringListObj(leaderLib).Data(j, 0))
                                rList.Add(id, somethingPriority, 0, 0, 0, 0, 0, True, False)

                            End If
                        End If
                    Next

                    If rList.Counter > -1 Then
                        rList.ReverseSortHighSpeed(False)
                        id = rList.Id(Math.Min(rList.Counter, myHeroFrames - 11))

                        If id > 0 Then
                            tbmp2 = New Bitmap(bodyW, bodyH, Imaging.PixelFormat.Format32bppPArgb)
                            tbmp2.SetResolution(DPIx, DPIy)
                            Dim tg As Graphics = Graphics.FromImage(tbmp2)
                            tg.Clear(Color.Transparent)
                            Dim tbmp3 As Bitmap = Game.CustomBitmapObj.DrawLeaderPortrait(id, bodyW, bodyH, False, -999, -1, -1, -1, -1, -1, -1, -1, False, False, -1)
                            DrawMod.DrawSimple(tg, tbmp3, 0, 0)
                            tg.Dispose()
                        End If
                    End If
                End If



                ' dyn 10 draws the portrait of the leader in key 104 into a 200x280 bitmap.
                If myHeroFrames = 10 Then
                    '   Hero-Portraits
                    h = tvc_legacy.FindWeightById(104)
                    If h > 0 Then
                        tbmp2 = New Bitmap(bodyW, bodyH, Imaging.PixelFormat.Format32bppPArgb)
                        tbmp2.SetResolution(DPIx, DPIy)
                        Dim tg As Graphics = Graphics.FromImage(tbmp2)
                        tg.Clear(Color.Transparent)
                        Dim tbmp3 As Bitmap = Game.CustomBitmapObj.DrawLeaderPortrait(h, bodyW, bodyH, False, -999, -1, -1, -1, -1, -1, -1, -1, False, False, -1)
                        DrawMod.DrawSimple(tg, tbmp3, 0, 0)
                        tg.Dispose()
                    End If

                End If

                ' dyn 20, 90 and 80 load pictures named after keys 105, 108 and 106 from the tech,
                ' model and formation folders, again trying graphicsAlt before graphics.
                If myHeroFrames = 20 Then
                    h = tvc_legacy.FindWeightById(105)
                    If h > 0 Then
                        Dim s1 As String = "shadow/complex1/tech/" & h.ToString & ".png"

                        Dim stream2 As System.IO.FileStream
                        Try
                            stream2 = New System.IO.FileStream(Game.AppPath & "graphicsAlt/" & s1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        Catch ex As Exception
                            stream2 = New System.IO.FileStream(Game.AppPath & "graphics/" & s1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        End Try
                        tbmp2 = Image.FromStream(stream2)
                        tbmp2.SetResolution(DPIx, DPIy)
                        stream2.Close()
                    End If
                End If
                ' dyn 30 draws the SF type named in column 5 of the key-107 decision, coloured
                ' using the current regime's SF type column 1 from list 306.
                If myHeroFrames = 30 Then
                    h = tvc_legacy.FindWeightById(107)
                    If h > 0 Then
                        Dim decLib As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 228, 0, 0))  ' event-decisions
                        Dim sftid As Integer = Val(Game.Data.StringListObj(decLib).GetData(0, h, 5))
                        Dim myVictorySft As Integer = Game.HandyFunctionsObj.GetSFTypeByID(sftid)
                        If myVictorySft > -1 Then
                            Dim lib1 As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))  ' 1=Regimes
                            Dim lib2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))  '1=SF types

                            Dim myVictoryRegimeUnit As Integer = Game.Data.RegimeObj(Game.Data.Turn).id
                            Dim regSfCap As Integer = Val(Game.Data.StringListObj(lib1).GetData(0, myVictoryRegimeUnit, 2))
                            Dim colID As Integer = Val(Game.Data.StringListObj(lib2).GetData(0, regSfCap, 1))

                            Dim factorID As Integer = colID

                            tbmp2 = Game.CustomBitmapObj.DrawSFTypeGraphic(myVictorySft, False, colID, Game.Data.Turn, -1, 0)
                        End If

                    End If
                End If
                If myHeroFrames = 90 Then
                    h = tvc_legacy.FindWeightById(108)
                    If h > 0 Then
                        Dim s1 As String = "shadow/complex1/model/" & h.ToString & ".png"
                        Dim stream2 As System.IO.FileStream
                        Try
                            stream2 = New System.IO.FileStream(Game.AppPath & "graphicsAlt/" & s1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        Catch ex As Exception
                            stream2 = New System.IO.FileStream(Game.AppPath & "graphics/" & s1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        End Try

                        tbmp2 = Image.FromStream(stream2)
                        tbmp2.SetResolution(DPIx, DPIy)
                        stream2.Close()
                    End If
                End If
                ' dyn 50 reads a planet index from row 79 of the SE_Random list and uses it as a
                ' column of row 94 to get a file name. Here graphics is tried before graphicsAlt.
                If myHeroFrames = 50 Then
                    'planet model
                    Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))
                    Dim currentGer As Integer = Val(Game.Data.StringListObj(libA).GetData(0, 79, 2))
                    If currentGer > -1 Then
                        Dim currentGerBmp As String = Game.Data.StringListObj(libA).GetData(0, 94, currentGer)
                        If currentGerBmp.Length > 0 Then
                            Dim s1 As String = "shadow/random/planets/" & currentGerBmp.ToString
                            Dim stream2 As System.IO.FileStream
                            Try
                                stream2 = New System.IO.FileStream(Game.AppPath & "graphics/" & s1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            Catch ex As Exception
                                stream2 = New System.IO.FileStream(Game.AppPath & "graphicsAlt/" & s1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            End Try

                            tbmp2 = Image.FromStream(stream2)
                            tbmp2.SetResolution(DPIx, DPIy)
                            stream2.Close()
                        End If
                    End If

                End If
                ' dyn 70 and 71 draw regime key 102's banner sprites at 124x210, colorized with
                ' its first and second colours. 71 also draws the symbol sprite at (4, 18).
                If myHeroFrames = 70 Or myHeroFrames = 71 Then

                    h = tvc_legacy.FindWeightById(102) '  Regime
                    If h > 0 Then
                        Dim r2 As Integer = Game.HandyFunctionsObj.GetRegimeByID(h)


                        If r2 > -1 Then
                            tbmp2 = New Bitmap(124, 210, Imaging.PixelFormat.Format32bppPArgb)
                            tbmp2.SetResolution(DPIx, DPIy)
                            Dim g2 As Graphics = Graphics.FromImage(tbmp2)
                            g2.Clear(Color.Transparent)

                            Dim tx, ty, tw, th As Integer
                            tx = 0
                            ty = 0
                            tw = 124
                            th = 210
                            Dim spriteID As Integer = Game.Data.RegimeObj(r2).BannerSpriteNr
                            Dim tempbmp As Bitmap = BitmapStore.GetBitmap(spriteID, 0)
                            DrawMod.DrawScaledColorized2(g2, tempbmp, tx, ty, tw, th, 124, 210, Game.Data.RegimeObj(r2).Red / 255, Game.Data.RegimeObj(r2).Green / 255, Game.Data.RegimeObj(r2).Blue / 255, 1)
                            spriteID = Game.Data.RegimeObj(r2).BannerSpriteNr2
                            If spriteID > 0 Then
                                tempbmp = BitmapStore.GetBitmap(spriteID, 0)
                                DrawMod.DrawScaledColorized2(g2, tempbmp, tx, ty, tw, th, 124, 210, Game.Data.RegimeObj(r2).Red2 / 255, Game.Data.RegimeObj(r2).Green2 / 255, Game.Data.RegimeObj(r2).Blue2 / 255, 1)
                            End If

                            If myHeroFrames = 71 Then
                                spriteID = Game.Data.RegimeObj(r2).SymbolSpriteNr
                                If spriteID > 0 Then
                                    tempbmp = BitmapStore.GetBitmap(spriteID, 0)
                                    DrawMod.Draw(g2, tempbmp, tx + 4, ty + 18, -1 + (Game.Data.RegimeObj(r2).Red3 / 255), -1 + (Game.Data.RegimeObj(r2).Green3 / 255), -1 + (Game.Data.RegimeObj(r2).Blue3 / 255), 0.95)
                                End If
                            End If

                            g2.Dispose()
                        End If
                    End If

                End If
                ' dyn 72 draws regime key 102's symbol sprite into an 80x80 bitmap.
                If myHeroFrames = 72 Then

                    h = tvc_legacy.FindWeightById(102) '  Regime
                    If h > 0 Then
                        Dim r2 As Integer = Game.HandyFunctionsObj.GetRegimeByID(h)


                        If r2 > -1 Then
                            tbmp2 = New Bitmap(80, 80, Imaging.PixelFormat.Format32bppPArgb)
                            tbmp2.SetResolution(DPIx, DPIy)
                            Dim g2 As Graphics = Graphics.FromImage(tbmp2)
                            g2.Clear(Color.Transparent)

                            Dim spriteID As Integer = Game.Data.RegimeObj(r2).SymbolSpriteNr
                            If spriteID > 0 Then
                                Dim tempbmp As Bitmap = BitmapStore.GetBitmap(spriteID, 0)
                                DrawMod.DrawSimple(g2, tempbmp, 0, 0)
                            End If

                            g2.Dispose()
                        End If
                    End If

                End If
                If myHeroFrames = 80 Then
                    h = tvc_legacy.FindWeightById(106)
                    If h > 0 Then
                        Dim s1 As String = "shadow/complex1/formation/" & h.ToString & ".png"
                        Dim stream2 As System.IO.FileStream
                        Try
                            stream2 = New System.IO.FileStream(Game.AppPath & "graphicsAlt/" & s1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        Catch ex As Exception
                            stream2 = New System.IO.FileStream(Game.AppPath & "graphics/" & s1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        End Try

                        tbmp2 = Image.FromStream(stream2)
                        tbmp2.SetResolution(DPIx, DPIy)
                        stream2.Close()
                    End If

                End If
                ' dyn 40 uses the asset in key 103 and dyn 41 the asset in key 113. Column 8 of
                ' its list 144 entry selects an event picture, drawn into a 131x111 bitmap; a
                ' column value of 0 leaves that bitmap transparent.
                If myHeroFrames = 40 Or myHeroFrames = 41 Then
                    'use asset
                    h = tvc_legacy.FindWeightById(103)

                    If myHeroFrames = 41 Then 'use asset2
                        h = tvc_legacy.FindWeightById(113)

                    End If
                    If h > 0 Then
                        Dim libB As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))   ' 4=special buildings
                        Dim col As Integer = Val(Game.Data.StringListObj(libB).GetData(0, h, 8))    '   Col
                        Dim cRow As Integer = Val(Game.Data.StringListObj(libB).GetData(0, h, 2))    ' viewRow
                        tbmp2 = New Bitmap(131, 111, Imaging.PixelFormat.Format32bppPArgb)
                        tbmp2.SetResolution(DPIx, DPIy)
                        Dim g2 As Graphics = Graphics.FromImage(tbmp2)
                        g2.Clear(Color.Transparent)

                        If col > 0 Then
                            'size: 131 / 111
                            Dim tt = cRow
                            If tt > 5 Then
                                tt = 5
                            End If
                            If tt < 1 Then
                                tt = 1
                            End If
                            tt = tt - 1
                            Dim ttt As Integer = 2 + (tt * 134)
                            Dim tempbmp As Bitmap = BitmapStore.GetBitmap(Game.Data.EventPicNr(col), 0)
                            DrawMod.DrawSimple(g2, tempbmp, 0, 0)
                        End If

                        g2.Dispose()

                    End If


                End If


                Dim miniArmyLinkedcardNr As Integer = -1

                ' dyn 101 to 104 show card slots 1 to 4, keyed by 118 to 121. The card in the
                ' current regime's hand whose TempVar0 equals the key is drawn at 190x266, and its
                ' hand position is remembered for the tooltip below.
                If myHeroFrames >= 101 And myHeroFrames <= 104 Then

                    h = tvc_legacy.FindWeightById(117 + (myHeroFrames - 100)) '  cardnr
                    If h > 0 Then
                        tbmp2 = New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
                        tbmp2.SetResolution(DPIx, DPIy)
                        Dim g2 As Graphics = Graphics.FromImage(tbmp2)
                        g2.Clear(Color.Transparent)

                        id = -1

                        Dim j As Integer
                        For j = 0 To Game.Data.RegimeObj(Game.Data.Turn).ActionCardCounter
                            If Game.Data.ActionCardObj(Game.Data.RegimeObj(Game.Data.Turn).ActionCard(j)).TempVar0 = h Then
                                id = Game.Data.RegimeObj(Game.Data.Turn).ActionCard(j)
                                miniArmyLinkedcardNr = j
                            End If
                        Next

                        Dim tbmp5 As Bitmap = Game.CustomBitmapObj.DrawActionCardSe1(Game.Data.Turn, id, -1, 1, False, 0, h, False)

                        DrawMod.DrawSimple(g2, tbmp5, 0, 0)

                        g2.Dispose()
                    End If


                End If

                ' Layer placement and tint come from its variables: "x" and "y" give the corner;
                ' "x2" to "y4" are -1 unless present; "colm" is the colour mode; "cola" the alpha;
                ' "colr", "colg" and "colb" tint multipliers that apply only when all three are
                ' present.
                Dim posX, posY, posX2, posY2, posX3, posY3, posX4, posY4 As Integer
                Dim colA, colR, colG, colB As Integer
                posX = 0
                posY = 0
                posX2 = -1
                posY2 = -1
                posX3 = -1
                posY3 = -1
                posX4 = -1
                posY4 = -1
                colA = 255
                colR = -1
                colG = -1
                colB = -1
                If Not IsNothing(.fileVars(slb.Id(i))) Then
                    posX = .fileVars(slb.Id(i)).FindWeightById("x")
                    posY = .fileVars(slb.Id(i)).FindWeightById("y")
                    If .fileVars(slb.Id(i)).FindNr("x2", -1, -1, -1, -1, -1) > -1 Then
                        posX2 = .fileVars(slb.Id(i)).FindWeightById("x2")
                        posY2 = .fileVars(slb.Id(i)).FindWeightById("y2")

                    End If
                    If .fileVars(slb.Id(i)).FindNr("x3", -1, -1, -1, -1, -1) > -1 Then
                        posX3 = .fileVars(slb.Id(i)).FindWeightById("x3")
                        posY3 = .fileVars(slb.Id(i)).FindWeightById("y3")

                    End If
                    If .fileVars(slb.Id(i)).FindNr("x4", -1, -1, -1, -1, -1) > -1 Then
                        posX4 = .fileVars(slb.Id(i)).FindWeightById("x4")
                        posY4 = .fileVars(slb.Id(i)).FindWeightById("y4")
                    End If
                    colorMode = .fileVars(slb.Id(i)).FindWeightById("colm")
                    If .fileVars(slb.Id(i)).FindNr("cola", -1, -1, -1, -1, -1) > -1 Then
                        colA = .fileVars(slb.Id(i)).FindWeightById("cola")
                    End If

                    If .fileVars(slb.Id(i)).FindNr("colr", -1, -1, -1, -1, -1) > -1 Then
                        colR = .fileVars(slb.Id(i)).FindWeightById("colr")
                    End If
                    If .fileVars(slb.Id(i)).FindNr("colg", -1, -1, -1, -1, -1) > -1 Then
                        colG = .fileVars(slb.Id(i)).FindWeightById("colg")
                    End If
                    If .fileVars(slb.Id(i)).FindNr("colb", -1, -1, -1, -1, -1) > -1 Then
                        colB = .fileVars(slb.Id(i)).FindWeightById("colb")
                    End If


                End If


                Dim colortag As Boolean = False
                Dim colortag_id As String = "xxxNONExxx"
                ' Colour modes 3, 2 and 6 take a plant, sea or rock colour number from rows 134,
                ' 135 and 136 of the SE_Random list and form a tag such as "seaColor4". A number
                ' of 0 or less leaves the layer uncoloured.
                If colorMode = 3 Then
                    '   id = planetColor
                    Dim rndLib As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))  ' 1 = rndPlanet
                    Dim p As Integer = Val(Game.Data.StringListObj(rndLib).GetData(0, 134, 2))
                    If p > 0 Then
                        colortag = True
                        colortag_id = "plantColor" & p.ToString
                    End If
                End If
                If colorMode = 2 Then
                    '   id = seaColor
                    Dim rndLib As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))  ' 1 = rndPlanet
                    Dim p As Integer = Val(Game.Data.StringListObj(rndLib).GetData(0, 135, 2))
                    If p > 0 Then
                        colortag = True
                        colortag_id = "seaColor" & p.ToString
                    End If

                End If
                If colorMode = 6 Then
                    Dim rndLib As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))  ' 1 = rndPlanet
                    Dim p As Integer = Val(Game.Data.StringListObj(rndLib).GetData(0, 136, 2))
                    If p > 0 Then
                        colortag = True
                        colortag_id = "rockColor" & p.ToString
                    End If

                End If

                'check for rndcolors
                If colortag Then
                    Dim tempColorList As Integer
                    Dim itemId As Integer
                    Dim itemDesc As String
                    Dim r1, g1, b1 As Integer
                    Dim c1, c2, c3 As Integer
                    colortag_id = colortag_id.ToLower

                    tempColorList = Game.HandyFunctionsObj.GetStringListByID(CInt(Game.Data.RuleVar(451))) '    SE_Data/New_color

                    For j = 0 To Game.Data.StringListObj(tempColorList).Length
                        itemId = Val(Game.Data.StringListObj(tempColorList).Data(j, 0))
                        If itemId > 0 Then
                            'load color
                            itemDesc = Game.Data.StringListObj(tempColorList).Data(j, 1)
                            r1 = Val(Game.Data.StringListObj(tempColorList).Data(j, 2))
                            g1 = Val(Game.Data.StringListObj(tempColorList).Data(j, 3))
                            b1 = Val(Game.Data.StringListObj(tempColorList).Data(j, 4))
                            c1 = Val(Game.Data.StringListObj(tempColorList).Data(j, 5))
                            c2 = Val(Game.Data.StringListObj(tempColorList).Data(j, 6))
                            c3 = Val(Game.Data.StringListObj(tempColorList).Data(j, 7))
                            itemDesc = Game.Data.StringListObj(tempColorList).Data(j, 8)

                            If LCase(itemDesc) = colortag_id Then
                                'run new color code here.
                                If Trim(LCase(Game.Data.StringListObj(tempColorList).Data(j, 2))) <> "gray" Then
                                    DrawMod.ModifyColorOfBitmapHighSpeed(tbmp2, r1, g1, b1, c1, c2, c3)
                                Else
                                    DrawMod.ModifyColorOfBitmapToGrayHighSpeed(tbmp2, g1)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                End If

                Dim drawX, drawY As Integer
                Dim useRect, useTrapezoid As Boolean
                drawX = 0
                drawY = 0
                useRect = False
                useTrapezoid = False
                If posX > 0 Then
                    drawX = posX
                End If
                If posY > 0 Then
                    drawY = posY
                End If


                ' A set fourth corner with a set second corner draws the layer into the four-point
                ' shape. A fourth corner alone stretches it into a rectangle: x 100, y 50, x4 500,
                ' y4 350 give 400x300. Otherwise it is drawn at natural size at x, y.
                If posX4 > 0 Or posY4 > 0 Then
                    If posX2 > 0 Or posY2 > 0 Then
                        useTrapezoid = True
                        Dim p(3) As PointF
                        p(0) = New PointF(posX, posY)
                        p(1) = New PointF(posX2, posY2)
                        p(2) = New PointF(posX3, posY3)
                        p(3) = New PointF(posX4, posY4)
                        corners = p
                    Else
                        useRect = True
                        newRect = New Rectangle(posX, posY, posX4 - posX, posY4 - posY)
                    End If
                End If

                Dim drawR As Integer = 255
                Dim drawG As Integer = 255
                Dim drawB As Integer = 255
                Dim drawA As Integer = 255
                ' Base colour: mode 1 reads R, G and B from rows 141 to 143 of the SE_Random list;
                ' modes 4 and 5 use the first or second colour of the regime whose turn it is; all
                ' other modes stay white.
                If colorMode = 1 Then
                    Dim rndLib As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))
                    drawR = Val(Game.Data.StringListObj(rndLib).GetData(0, 141, 2))
                    drawG = Val(Game.Data.StringListObj(rndLib).GetData(0, 142, 2))
                    drawB = Val(Game.Data.StringListObj(rndLib).GetData(0, 143, 2))
                ElseIf colorMode = 4 Then
                    drawR = Game.Data.RegimeObj(myVictoryPlayer).Red
                    drawG = Game.Data.RegimeObj(myVictoryPlayer).Green
                    drawB = Game.Data.RegimeObj(myVictoryPlayer).Blue
                ElseIf colorMode = 5 Then
                    drawR = Game.Data.RegimeObj(myVictoryPlayer).Red2
                    drawG = Game.Data.RegimeObj(myVictoryPlayer).Green2
                    drawB = Game.Data.RegimeObj(myVictoryPlayer).Blue2
                End If
                ' cola and the tints scale the base colour. Example: cola 128 gives CInt(255 * 128
                ' / 255) = 128, and drawR 200 with colR 128 gives CInt(100.39) = 100. Results
                ' above 255 are capped.
                If colA < 255 Then
                    drawA = CInt(drawA * colA / 255)
                End If
                If colR > -1 And colG > -1 And colB > -1 Then
                    drawR = CInt(drawR * colR / 255)
                    drawG = CInt(drawG * colG / 255)
                    drawB = CInt(drawB * colB / 255)
                    If drawR > 255 Then
                        drawR = 255
                    End If
                    If drawG > 255 Then
                        drawG = 255
                    End If
                    If drawB > 255 Then
                        drawB = 255
                    End If
                End If

                If useTrapezoid Then
                    DrawMod.DrawTrapezoid(g, tbmp2, corners, drawR, drawG, drawB, drawA)
                ElseIf useRect Then
                    ' Pure white at full alpha draws the image untouched. Otherwise each channel
                    ' is passed as -1 + c / 255, so 255 gives 0 and 128 gives about -0.498, with
                    ' alpha as c / 255.
                    If drawR = 255 And drawG = 255 And drawB = 255 And drawA = 255 Then
                        DrawMod.DrawScaledColorized(g, tbmp2, newRect.X, newRect.Y, newRect.Width, newRect.Height, tbmp2.Width, tbmp2.Height, 1, 1, 1, 1)
                    Else
                        DrawMod.DrawScaledColorized(g, tbmp2, newRect.X, newRect.Y, newRect.Width, newRect.Height, tbmp2.Width, tbmp2.Height, -1 + (drawR / 255), -1 + (drawG / 255), -1 + (drawB / 255), drawA / 255)
                    End If
                ElseIf drawR = 255 And drawG = 255 And drawB = 255 And drawA = 255 Then
                    g.DrawImage(tbmp2, New Rectangle(drawX, drawY, tbmp2.Width, tbmp2.Height))
                Else
                    DrawMod.Draw(g, tbmp2, drawX, drawY, -1 + (drawR / 255), -1 + (drawG / 255), -1 + (drawB / 255), drawA / 255)
                End If


                ' Card layers get a hover tooltip unless drawn as a trapezoid. The area's corner
                ' is x, y; its size is the rectangle size, or the helper's 190x260 default for
                ' natural-size layers. It is tagged with the dyn value so each card slot registers
                ' once.
                If myHeroFrames >= 101 And myHeroFrames <= 104 Then
                    If miniArmyLinkedcardNr > -1 Then
                        If useTrapezoid Then


                        ElseIf useRect Then
                            Dim cardIndex As Integer = Game.Data.RegimeObj(Game.Data.Turn).ActionCard(miniArmyLinkedcardNr)
                            If cardIndex > -1 Then
                                Helper_MakeMouseOverForStratagem(True, drawX, drawY, cardIndex, newRect.Width, newRect.Height, myHeroFrames)
                            End If

                        Else

                            Dim cardIndex As Integer = Game.Data.RegimeObj(Game.Data.Turn).ActionCard(miniArmyLinkedcardNr)
                            If cardIndex > -1 Then
                                Helper_MakeMouseOverForStratagem(True, drawX, drawY, cardIndex, -1, -1, myHeroFrames)
                            End If

                        End If

                    End If

                End If


                ' File layers close their stream and free their image here; layers built from game
                ' data are freed by the check after.
                If usebasegraphic Then
                    stream1.Close()
                    stream1.Dispose()
                    stream1 = Nothing
                End If
                If usebasegraphic Then
                    tbmp2.Dispose()
                    tbmp2 = Nothing
                End If


                If Not IsNothing(tbmp2) Then
                    tbmp2.Dispose()
                    tbmp2 = Nothing
                End If

            Next
            g.Dispose()
            g = Nothing
            b.SetResolution(DPIx, DPIy)
            ' The finished composition replaces fullBmp; fullBmpName is left holding the name of
            ' the last layer drawn.
            fullBmp = b

        End With


        Return True

    End Function

    ''' <summary>
    ''' Decides whether a vidcom file's variable list fits the current context, returning True when
    ''' the list is empty. Variables with Data1 of 0 or less are named tags checked against the
    ''' context keys in VL or game state. Variables with a positive Data1 compare a value from list
    ''' Data1 with the weight, using the mode in Data2 and the source in Data3.
    ''' </summary>
    Public Function CheckVidcomVars(ByRef obj As SeNewGfxVidcomClass, rowNr As Integer, idMode As Boolean, ByRef VL As SimpleStringList) As Boolean
        If obj.fileVars(rowNr).Counter = -1 Then
            Return True
        End If
        Dim ret As Integer = 1

        For idC = 0 To obj.fileVars(rowNr).Counter
            If obj.fileVars(rowNr).Data1(idC) <= 0 Then
                Dim idD As String = obj.fileVars(rowNr).Id(idC)
                idD = Trim(LCase(idD))
                Dim intA As Integer = Val(obj.fileVars(rowNr).Weight(idC))
                ' The value tags ("cards", "fasset", "depl", "model", "oob", "tech", "asset",
                ' "cg") match when the context key (129, 113, 111, 108, 106, 105, 103, 117) is
                ' positive and equals the weight. ret is first set to 0 and then set back to 1 on
                ' a match.
                If idD = "cards" Then 'cards (enabled)
                    Dim CK As Integer = VL.FindWeightById(129)
                    ret = 0
                    If CK > 0 Then
                        If CK = intA Then
                            ret = 1
                        End If
                    End If
                End If
                ' "cardnr" n from 1 to 4 matches when card slot key 117 + n is positive; any other
                ' n leaves ret at 0.
                If idD = "cardnr" Then 'cardNr (1,2,3,4)
                    ret = 0
                    Dim intTV As Integer = intA
                    If intTV >= 1 And intTV <= 4 Then
                        Dim CK As Integer = VL.FindWeightById(117 + intTV)
                        If CK > 0 Then
                            ret = 1
                        End If
                    End If
                End If
                If idD = "fasset" Then 'fasset
                    Dim CK As Integer = VL.FindWeightById(113)
                    ret = 0
                    If CK > 0 Then
                        If CK = intA Then
                            ret = 1
                        End If
                    End If
                End If
                If idD = "depl" Then 'depl
                    Dim CK As Integer = VL.FindWeightById(111)
                    ret = 0
                    If CK > 0 Then
                        If CK = intA Then
                            ret = 1
                        End If
                    End If
                End If
                If idD = "model" Then 'model
                    Dim CK As Integer = VL.FindWeightById(108)
                    ret = 0
                    If CK > 0 Then
                        If CK = intA Then
                            ret = 1
                        End If
                    End If
                End If
                If idD = "oob" Then 'oob
                    Dim CK As Integer = VL.FindWeightById(106)
                    ret = 0
                    If CK > 0 Then
                        If CK = intA Then
                            ret = 1
                        End If
                    End If
                End If
                If idD = "tech" Then 'tech
                    Dim CK As Integer = VL.FindWeightById(105)
                    ret = 0
                    If CK > 0 Then
                        If CK = intA Then
                            ret = 1
                        End If
                    End If
                End If
                If idD = "asset" Then 'asset
                    Dim CK As Integer = VL.FindWeightById(103)
                    ret = 0
                    If CK > 0 Then
                        If CK = intA Then
                            ret = 1
                        End If
                    End If
                End If

                If idD = "cg" Then 'cg
                    Dim CK As Integer = VL.FindWeightById(117)
                    ret = 0
                    If CK > 0 Then
                        If CK = intA Then
                            ret = 1
                        End If
                    End If
                End If
                ' "ccg" fails only when the current regime's SF type has a positive column 1 value
                ' that differs from the weight; a regime without an SF type passes.
                If idD = "ccg" Then 'ccg
                    Dim libA As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))  ' Regimes
                    Dim libB As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))  ' SF-Types
                    Dim CK As Integer = Val(Game.Data.StringListObj(libA).GetData(0, Game.Data.RegimeObj(Game.Data.Turn).id, 2))
                    If CK > 0 Then
                        Dim sfType As Integer = Val(Game.Data.StringListObj(libB).GetData(0, CK, 1))
                        If sfType > 0 Then
                            If sfType <> intA Then
                                ret = 0
                            End If
                        End If
                    End If

                End If
                ' "env" reads row 1, column 2 of the game-view list. A value of 2 or more requires
                ' a weight of 1, and a lower value requires any weight other than 1.
                If idD = "env" Then 'env
                    Dim libA As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0)) ' 2 = gameview
                    Dim CK As Integer = Val(Game.Data.StringListObj(libA).GetData(0, 1, 2))
                    Dim cl As Integer = Val(Game.Data.StringListObj(libA).GetData(0, 1, 2))
                    If CK >= 2 Or cl >= 2 Then
                        If intA <> 1 Then
                            ret = 0
                        End If
                    Else
                        If intA = 1 Then
                            ret = 0
                        End If
                    End If
                End If
                ' "dlc" fails when the named content is absent. Content 3 also needs politics
                ' enabled and content 2 needs navy enabled.
                If idD = "dlc" Then 'dlc
                    If Game.CheckDLCpresent(intA) Then
                        If intA = 3 Then
                            If Not Game.EventRelatedObj.Helper_PolticsEnabled() Then
                                ret = 0
                            End If
                        ElseIf intA = 2 Then
                            If Not Game.EventRelatedObj.Helper_NavyEnabled() Then
                                ret = 0
                            End If
                        End If
                    Else
                        ret = 0
                    End If
                End If

                ' "body" takes the regime from key 102, or from the current turn, and tests three
                ' body rows of list 388 in turn, where a later hit overrides an earlier one (1,
                ' then 2, then 3). No hit gives 0, so a weight of 0 matches a regime with none.
                If idD = "body" Then
                    Dim regimeID As Integer = Game.Data.RegimeObj(Game.Data.Turn).id
                    Dim CK As Integer = VL.FindWeightById(102) ' TV regimeHome
                    If CK > 0 Then
                        regimeID = CK
                    End If
                    Dim [lib] As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.EventRelatedObj.CheckStringlistID("SE_Data", 388, 0, 0)) 'regime-body

                    Dim e1 As Integer = Val(Game.Data.StringListObj([lib]).FindRow2(1, 11, 0, regimeID)) 'Body_Snake
                    Dim e2 As Integer = Val(Game.Data.StringListObj([lib]).FindRow2(1, 28, 0, regimeID)) 'body_snake_human
                    Dim e3 As Integer = Val(Game.Data.StringListObj([lib]).FindRow2(1, 29, 0, regimeID)) 'Body_humanoid
                    Dim r As Integer = 0
                    Dim st1, st2, st3 As Boolean
                    If e1 > -1 Then

                        st1 = True
                        r = 1
                    End If
                    If e2 > -1 Then

                        st2 = True
                        r = 2
                    End If
                    If e3 > -1 Then

                        st3 = True
                        r = 3
                    End If
                    If intA <> r Then
                        ret = 0
                    End If

                End If
            Else
                Dim idD As String = obj.fileVars(rowNr).Id(idC)
                idD = Trim(LCase(idD))
                Dim intA As Integer = Val(obj.fileVars(rowNr).Weight(idC))
                Dim intB, intC, intD As Integer
                intB = Val(obj.fileVars(rowNr).Data1(idC))
                intC = Val(obj.fileVars(rowNr).Data2(idC))
                intD = Val(obj.fileVars(rowNr).Data3(idC))

                'dynamic tags: id + subclass + logic

                If intB = 86 Then 'static / random color-swap
                    Dim libA As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))
                    Dim st As Integer = Val(idD)
                    Dim ak1 As Integer = Val(Game.Data.StringListObj(libA).GetData(0, st, 2))
                    If intC = 1 Then 'exact equal:
                        If ak1 <> intA Then 'no match = invalid
                            ret = 0
                        End If
                    ElseIf intC = 2 Then 'exact smaller:
                        If ak1 < intA Then 'no match = invalid
                            ret = 0
                        End If
                    ElseIf intC = 3 Then 'exact bigger:
                        If ak1 > intA Then 'no match = invalid
                            ret = 0
                        End If
                    End If
                End If


                ' Same comparison against column 2 of the game-view list, with the row given by
                ' the tag name as a number.
                If intB = 156 Then 'gameView
                    Dim [lib] As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0)) ' 2 = gameview
                    Dim st As Integer = Val(idD)
                    Dim ak1 As Integer = Val(Game.Data.StringListObj([lib]).GetData(0, st, 2))
                    If intC = 1 Then 'exact equal:
                        If ak1 <> intA Then 'no match = invalid
                            ret = 0
                        End If
                    ElseIf intC = 2 Then 'exact smaller:
                        If ak1 < intA Then 'no match = invalid
                            ret = 0
                        End If
                    ElseIf intC = 3 Then 'exact bigger:
                        If ak1 > intA Then 'no match = invalid
                            ret = 0
                        End If
                    End If
                End If

                ' Zone attributes use zone key 101, or the leader's zone when Data3 is 1 and a
                ' leader is known. With no zone the variable fails; otherwise the value for this
                ' zone and tag name is compared as above.
                If intB = 160 Then
                    Dim [lib] As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0)) 'zone -attributes
                    Dim st As Integer = VL.FindWeightById(101)
                    Dim lib1 As Integer = VL.FindWeightById(104)
                    If intD = 1 Then    'zone comes from leader
                        If lib1 > 0 Then   'leader present
                            st = GetLeaderZone(lib1) 'check for new zone, if any
                        End If
                        If st <= 0 Then
                            st = VL.FindWeightById(101)
                        End If
                    End If
                    If st > 0 Then 'zone found
                        Dim ak1 As Integer = Val(Game.Data.StringListObj([lib]).GetData2(0, st, 1, idD, 2)) 'zone-ID, libB, index of use, 
                        If intC = 1 Then 'exact equal:
                            If ak1 <> intA Then 'no match = invalid
                                ret = 0
                            End If
                        ElseIf intC = 2 Then 'exact smaller:
                            If ak1 < intA Then 'no match = invalid
                                ret = 0
                            End If
                        ElseIf intC = 3 Then 'exact bigger:
                            If ak1 > intA Then 'no match = invalid
                                ret = 0
                            End If
                        End If


                    Else
                        ret = 0

                    End If
                End If


                ' Regime attributes use regime key 102, or the current regime when Data3 is 1; no
                ' positive regime fails the variable.
                If intB = 210 Then
                    Dim [lib] As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0)) 'regime
                    Dim st As Integer = VL.FindWeightById(102)
                    If intD = 1 Then
                        st = Game.Data.RegimeObj(Game.Data.Turn).id
                    End If
                    If st > 0 Then
                        Dim ak1 As Integer = Val(Game.Data.StringListObj([lib]).GetData2(0, st, 1, idD, 2))
                        If intC = 1 Then 'exact equal:
                            If ak1 <> intA Then 'no match = invalid
                                ret = 0
                            End If
                        ElseIf intC = 2 Then 'exact smaller:
                            If ak1 < intA Then 'no match = invalid
                                ret = 0
                            End If
                        ElseIf intC = 3 Then 'exact bigger:
                            If ak1 > intA Then 'no match = invalid
                                ret = 0
                            End If
                        End If
                    Else
                        ret = 0

                    End If
                End If


            End If

        Next

        If ret = 1 Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Loads the page's main picture. A composed picture is tried first and the file is loaded only
    ''' when that fails. If the file cannot be opened, fallbacks are tried in turn: the same name
    ''' ending in 1, then a keyword-chosen picture, then 101a.jpg.
    ''' </summary>
    Sub loadSpecificFullBmp(ByVal s As String, madeWithNewGfx As Boolean)
        ' Because And binds before Or, this test is True exactly when madeWithNewGfx is True.
        If Game.HandyFunctionsObj.useNewGfxVidcom("", -1) And madeWithNewGfx Or madeWithNewGfx Then
            Dim rett As Boolean = loadSpecificFullBmp_NEWGFX(s)
            If rett Then
                Return
            End If
        End If

        Dim b, tempbmp As Bitmap
        Dim graphics1 As Graphics

        If Not IsNothing(fullBmp) Then
            fullBmp.Dispose()
            fullBmp = Nothing
        End If

        ' fullBmpName keeps the requested path even when a fallback file ends up being loaded.
        fullBmpName = s



        s = BitmapStore.FileNameOverride(s)
        Dim fileStream2 As System.IO.FileStream
        Try
            fileStream2 = New System.IO.FileStream(s, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch ex As Exception
            ' First fallback: trailing digits of the name are replaced by "1". Example:
            ' "intro12.jpg" becomes "intro1.jpg", and "scene.jpg" becomes "scene1.jpg". The path
            ' is switched to backslashes first so Path splits it.
            s = s.Replace("/", "\")
            Dim s2 As String = s
            Dim directory As String = System.IO.Path.GetDirectoryName(s)
            Dim extension As String = System.IO.Path.GetExtension(s)
            Dim fileName As String = System.IO.Path.GetFileNameWithoutExtension(s)
            Dim end_i As Integer = fileName.Length - 1
            While end_i >= 0 AndAlso Char.IsDigit(fileName(end_i))
                end_i -= 1
            End While
            Dim lastFileName = fileName.Substring(0, end_i + 1)
            Dim newFileName As String = lastFileName & "1" & extension
            s = directory & "\" & newFileName

            Try
                s = BitmapStore.FileNameOverride(s)
                fileStream2 = New System.IO.FileStream(s, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Catch ex2 As Exception
                Try
                    s = s2
                    If InStr(s.ToLower, "1009") > 0 Then    ' screw it
                        s = directory & "\" & "ssf.jpg"
                    ElseIf InStr(s.ToLower, "virtus") > 0 Then
                        s = directory & "\" & "virtus.jpg"
                    ElseIf InStr(s.ToLower, "compu") > 0 Or InStr(s.ToLower, "syndic") > 0 Then
                        s = directory & "\" & "compu.jpg"
                    ElseIf InStr(s.ToLower, "palace") > 0 Or InStr(s.ToLower, "coup") > 0 Or InStr(s.ToLower, "purge") > 0 Or InStr(s.ToLower, "uprising") > 0 Then
                        s = directory & "\" & "unrest.jpg"
                    ElseIf InStr(s.ToLower, "fanatic") > 0 Then
                        s = directory & "\" & "fanatic.jpg"
                    ElseIf InStr(s.ToLower, "feudal") > 0 Then
                        s = directory & "\" & "feudal.jpg"
                    Else    'fallback
                        s = directory & "\" & "101a.jpg"
                    End If
                    fileStream2 = New System.IO.FileStream(s, System.IO.FileMode.Open, System.IO.FileAccess.Read)


                Catch ex3 As Exception
                    s = directory & "\" & "101a.jpg" ' fallback
                    fileStream2 = New System.IO.FileStream(s, System.IO.FileMode.Open, System.IO.FileAccess.Read)

                End Try

            End Try

        End Try

        ' As in loadSpecificBmp, the picture is copied into a 32bpp premultiplied bitmap so the
        ' stream and the temporary image can be released.
        tempbmp = Image.FromStream(fileStream2)
        b = New Bitmap(tempbmp.Width, tempbmp.Height, Imaging.PixelFormat.Format32bppPArgb)

        graphics1 = Graphics.FromImage(b)

        graphics1.DrawImage(tempbmp, New Rectangle(0, 0, tempbmp.Width, tempbmp.Height))

        graphics1.Dispose()
        graphics1 = Nothing

        b.SetResolution(DPIx, DPIy)

        fileStream2.Close()
        fileStream2.Dispose()
        fileStream2 = Nothing
        tempbmp.Dispose()
        tempbmp = Nothing

        fullBmp = b

    End Sub

    ''' <summary>
    ''' Runs the base mouse-move handling first. For product 7 and up, a move inside an open popup
    ''' is passed on in local coordinates, and the popup repaints and sets the repaint flag only
    ''' when it reports a change.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim ReturnValue As New ScreenReturnClass()

        ReturnValue = MyBase.HandleMouseMove(x, y)

        ' now let popups eventually check individual motionContext
        If Game.Data.Product >= 7 Then
            If udsActive Then
                If Not IsNothing(UdsWindow) Then
                    If x >= udsX And y >= udsY And x < udsX + udsW AndAlso y < udsY + udsH Then
                        Dim dc As Boolean = UdsWindow.SubPartList(0).HandleMouseMove(x - udsX, y - udsY)
                        If dc Then
                            ReturnValue.flag = True
                            UdsWindow.SubPartList(0).Paint()
                        End If
                    End If
                End If
            End If
        End If


        Return ReturnValue
    End Function


    ''' <summary>
    ''' Tab rectangles take priority: a hit with non-empty text sets a button tooltip and a Hand
    ''' cursor for codes above -1, or a Help cursor for lower codes, and then returns. The wait
    ''' cursor is never replaced.
    ''' </summary>
    Public Overrides Sub HandleTooltip(ByVal x As Integer, ByVal y As Integer, Optional ByVal skipReset As Boolean = False)

        Dim i As Integer
        If Not IsNothing(TabList) Then
            For i = 0 To TabList.Counter
                If x > TabList.Data1(i) And y > TabList.Data2(i) AndAlso x < TabList.Data1(i) + TabList.Data3(i) And y < TabList.Data2(i) + TabList.Data4(i) AndAlso TabList.Id(i).Length > 0 Then
                    Game.EditObj.TipColor = 0
                    Game.EditObj.TipText = TabList.Id(i)
                    Game.EditObj.TipTitle = ""
                    Game.EditObj.TipButton = True
                    If TabList.Data5(i) > -1 Then
                        If FormRef.Cursor <> Cursors.WaitCursor Then
                            FormRef.Cursor = Cursors.Hand
                        End If
                    Else
                        If FormRef.Cursor <> Cursors.WaitCursor Then
                            FormRef.Cursor = Cursors.Help
                        End If
                    End If
                    Exit Sub

                End If
            Next
        End If

        ' For product 7 and up the tip fields are cleared first, then an open popup may fill them
        ' for points inside it. The base handler is called with skipReset True in that case, and
        ' False otherwise, ignoring the caller's value.
        If Game.Data.Product >= 7 Then
            Game.EditObj.TipColor = 0
            Game.EditObj.TipText = ""
            Game.EditObj.TipTitle = ""
            Game.EditObj.TipButton = False
            Dim stoppedchecking As Boolean = False

            If udsActive Then
                If Not IsNothing(UdsWindow) Then
                    If x >= udsX And y >= udsY And x < udsX + udsW AndAlso y < udsY + udsH Then
                        UdsWindow.SubPartList(0).HandleToolTip(x - udsX, y - udsY)
                        stoppedchecking = True


                    End If
                End If
            End If

            If stoppedchecking Then
                MyBase.HandleTooltip(x, y, True)
            Else
                MyBase.HandleTooltip(x, y, False)
            End If
        Else
            MyBase.HandleTooltip(x, y, skipReset)
        End If

    End Sub

End Class
