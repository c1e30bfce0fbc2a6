''' <summary>
''' Renders one message of the current regime onto a tall off-screen "paper" bitmap and shows a
''' Height-tall window of it with a scrollbar. The paper holds either a letter or a dashboard. The
''' letter has a commander portrait, a header naming the sender, the nearest town, the date and the
''' subject, the body with glossary links, and a signature link. The dashboard appears when
''' keyVarsString holds &lt;type#dashboard&gt; and shows victory progress, logistics totals, a
''' weather forecast and upcoming reinforcements. The constructor copies the background and calls
''' MakeBitmap once, which fills paper, maxY and the mouse regions. Paint later copies the window
''' starting at curY. ShiftUp, ShiftDown, Click, MouseMove, HandleMouseUp and HandleTimerWheel only
''' move curY, and Paint shifts the mouse regions by the change in curY so clickable text stays
''' under its drawing.
''' </summary>
Public Class HardcodedDynamicArea
    Inherits SubPartClass
    Private OwnFont As Font

    Private Width As Integer
    Private Height As Integer
    Private game As GameClass
    Private backbitmap As Bitmap
    Private bx As Integer
    Private by As Integer
    ''' <summary>
    ''' Set to 1 when a click lands on the scrollbar track. MouseMove keeps dragging the thumb while
    ''' it is 1, and HandleMouseUp resets it to 0.
    ''' </summary>
    Private clickscroll As Integer
    ''' <summary>
    ''' Holds the text passed to the constructor. MakeBitmap renders the regime message picked by
    ''' mesNr instead of this field.
    ''' </summary>
    Public texty As String
    ''' <summary>
    ''' Vertical scroll offset into paper in pixels. Every path that changes it clamps it to
    ''' 0..maxY-Height.
    ''' </summary>
    Private curY As Integer
    ''' <summary>
    ''' Full height of paper, which HeightUsed reports. MakeBitmap makes it a multiple of 100 and at
    ''' least 100, so the 100-pixel background tiles fit exactly.
    ''' </summary>
    Private maxY As Integer
    ''' <summary>
    ''' The curY value of the last Paint. Paint moves every mouse rectangle by lastY-curY and then
    ''' syncs this field, so the regions keep paper coordinates minus the scroll.
    ''' </summary>
    Private lastY As Integer
    ''' <summary>
    ''' Pre-rendered content, maxY tall. MakeBitmap creates it, Paint draws a slice of it each frame
    ''' and SubDispose frees it.
    ''' </summary>
    Private paper As Bitmap
    ''' <summary>
    ''' When True there is no scrollbar column and no scroll clicks or drags, and paper is Width
    ''' wide with no tiled paper background.
    ''' </summary>
    Private alwaysBlockScrollBar As Boolean
    ''' <summary>
    ''' Chooses a paper width of Width-30 with tiles stretched to that width, instead of a fixed
    ''' 540-pixel paper with tiles at native size.
    ''' </summary>
    Private useActualWidth As Boolean
    ''' <summary>
    ''' Index into the current regime's MessString and MesName arrays. It selects the message body
    ''' and title.
    ''' </summary>
    Private mesNr As Integer
    ''' <summary>
    ''' Holds "&lt;key#value&gt;" pairs that MakeBitmap parses. It starts empty so the length test
    ''' in MakeBitmap works even if the constructor gets nothing.
    ''' </summary>
    Private keyVarsString As String = ""

    ''' <summary>
    ''' Frees the two bitmaps this part creates and sets the fields to Nothing, so a second call
    ''' does nothing.
    ''' </summary>
    Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If

        If Not IsNothing(paper) Then
            paper.Dispose()
            paper = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Turns pending wheel notches into 20-pixel scroll steps. A positive count scrolls up and a
    ''' negative count scrolls down. For example, MouseWheel = 3 gives three ShiftUp calls, moving
    ''' curY up by 60, clamped at 0. The counter is then consumed, MouseWheelWait is set to 4, and
    ''' True tells the caller the input was handled. With no notches it returns False.
    ''' </summary>
    Public Overrides Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer, ByRef tWindow As WindowClass) As Boolean
        If game.EditObj.MouseWheel > 0 Then
            For i As Integer = 1 To game.EditObj.MouseWheel
                ShiftUp()
            Next
            game.EditObj.MouseWheel = 0
            game.EditObj.MouseWheelWait = 4
            Return True
        ElseIf game.EditObj.MouseWheel < 0 Then
            ' Counting from -1 down to MouseWheel runs once per notch. For example, -2 gives two
            ' ShiftDown calls.
            For i As Integer = -1 To game.EditObj.MouseWheel Step -1
                ShiftDown()
            Next
            game.EditObj.MouseWheel = 0
            game.EditObj.MouseWheelWait = 4
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' With tJustCheckHeight True, the background copy and MakeBitmap are skipped, so paper and
    ''' maxY stay unset and only DoJustCheckHeight gives a meaningful result. bbx and bby are the
    ''' top-left of the region cut out of tbackbitmap.
    ''' </summary>
    Sub New(ByVal tMesNr As Integer, ByVal tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tTexty As String, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal talwaysBlockScrollBar As Boolean = False, Optional ByVal tJustCheckHeight As Boolean = False, Optional ByVal tUseActualWidth As Boolean = False, Optional ByVal tkeyVarsString As String = "")
        MyBase.New(twidth, theight)
        Width = twidth
        Height = theight
        game = tgame
        texty = tTexty
        useActualWidth = tUseActualWidth
        alwaysBlockScrollBar = talwaysBlockScrollBar
        mesNr = tMesNr
        keyVarsString = tkeyVarsString
        ' Cuts an OwnBitmap-sized rectangle starting at (bbx,bby) out of the caller's background.
        ' Paint can then repaint it under the paper every frame without keeping the caller's
        ' bitmap.
        If Not IsNothing(tbackbitmap) And Not tJustCheckHeight Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim e As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy makes the copied pixels, alpha included, replace the blank target instead
            ' of blending into it. The mode is switched back before the graphics object is
            ' released.
            e.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            e.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            e.CompositingMode = Drawing2D.CompositingMode.SourceOver
            e.Dispose()

        End If
        bx = bbx
        by = bby
        MouseOver = True
        ' Paper, maxY and the mouse regions exist only after this call. Paint and the scroll
        ' handlers depend on them.
        If tJustCheckHeight = False Then MakeBitmap()

    End Sub

    ''' <summary>
    ''' Reports the full paper height, not the visible Height, so a container can size or scroll
    ''' this part. It is 0 if MakeBitmap never ran.
    ''' </summary>
    Public Overrides Function HeightUsed() As Integer
        Return maxY
    End Function

    ''' <summary>
    ''' Hit-tests the point against the mouse regions with strict bounds, so points on an edge miss.
    ''' The first region that contains the point fills the tooltip fields. TipColor is reset first,
    ''' so a miss leaves it 0. An empty tip text is replaced with a row of dots so TipText is never
    ''' empty for a hit.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        game.EditObj.TipColor = 0
        For t As Integer = 0 To MouseCounter
            If x > MouseRect(t).X And x < MouseRect(t).X + MouseRect(t).Width Then
                If y > MouseRect(t).Y And y < MouseRect(t).Y + MouseRect(t).Height Then
                    game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(t)
                    game.EditObj.TipText = MouseText(t)
                    game.EditObj.TipColor = MouseData(t)
                    If game.EditObj.TipText.Length = 0 Then
                        game.EditObj.TipText = "..................."
                    End If
                    Exit For
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Lays out the raw regime message in a throwaway TextAreaClass2 at Width-30 wide, with 99 rows
    ''' and 16-pixel lines, and returns the height that layout used. This covers only the body.
    ''' MakeBitmap adds 200 pixels for the letter header and signature.
    ''' </summary>
    Public Function DoJustCheckHeight() As Integer

        Dim hh2 As Integer = -1
        Dim mytext As New TextAreaClass2(game, Width - 30, 99, game.BradatroFont4b, game.Data.RegimeObj(game.Data.Turn).MessString(mesNr), 16, Nothing, -1, -1, True, True, 1, False, 0, 0, 0, 0, False, True, False, True, False, True)
        hh2 = mytext.HeightUsed
        mytext.Dispose()
        mytext = Nothing
        DoJustCheckHeight = hh2
        hh2 = Math.Max(Height, hh2)

    End Function

    ''' <summary>
    ''' Returns the HistoricalUnitObj index of the current regime's highest-Type unit that has Type
    ''' 5 or more and a commander sprite, or -1 if none qualifies. Each candidate is weighted
    ''' Type*100 and the list is reverse-sorted. For example, Types 5 and 7 weigh 500 and 700, so
    ''' the Type 7 unit is returned.
    ''' </summary>
    Public Function GetHighestOfficer() As Integer
        '-1 error
        'Else units listnr
        Dim sl As New SimpleList
        Dim tValue As Integer
        For i As Integer = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).TempRegime = game.Data.Turn Then
                If game.Data.HistoricalUnitObj(i).Type >= 5 Then
                    If game.Data.HistoricalUnitObj(i).CommanderSpriteID > -1 Then
                        tValue = game.Data.HistoricalUnitObj(i).Type * 100
                        sl.Add(i, tValue, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next

        ' Counter is the last used index, so -1 means no candidate was added.
        If sl.Counter > -1 Then
            sl.ReverseSortHighSpeed(False)
            Return sl.Id(0)
        End If

        Return -1
    End Function


    ''' <summary>
    ''' Returns a clickable link token for the best named location within 20 hexes of the
    ''' commander's live unit. It returns "Unknown" when there is no index or no live unit, and "Far
    ''' from any town" when nothing is in range. The score is distance*1000/(cityLevel+1), so larger
    ''' places count as nearer. For example, a level-0 town 6 hexes away scores 6000, while a
    ''' level-2 city 12 hexes away scores 12000/3 = 4000.
    ''' </summary>
    Public Function GetLocation(ByVal hisNr As Integer) As String
        If hisNr < 0 Then Return "Unknown"
        Dim a As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sl As New SimpleList
        Dim dist As Integer
        Dim score As Integer
        Dim LocType As Integer
        ' Maps the historical unit to its live unit, because the search centre is the live unit's
        ' hex.
        Dim luNr As Integer = game.HandyFunctionsObj.GetUnitByHistorical(hisNr)
        If luNr = -1 Then Return "Unknown"
        a = 20

        Dim xx As Integer = game.Data.UnitObj(luNr).X
        Dim yy As Integer = game.Data.UnitObj(luNr).Y

        ' Scans a 41x41 square around the unit. The Distance check below then drops hexes in the
        ' corners that are farther than 20.
        For i = xx - a To xx + a
            For j = yy - a To yy + a
                If i >= 0 And j >= 0 Then
                    ' The bounds include MapWidth and MapHeight themselves, matching the 0 To
                    ' MapWidth loops used elsewhere on HexObj.
                    If i <= game.Data.MapObj(0).MapWidth And j <= game.Data.MapObj(0).MapHeight Then
                        If game.Data.MapObj(0).HexObj(i, j).Location > -1 Then
                            ' Locations whose name is empty or one character long are skipped, so
                            ' they never appear as the nearest town.
                            If game.Data.LocObj(game.Data.MapObj(0).HexObj(i, j).Location).Name.Length > 1 Then
                                dist = game.HandyFunctionsObj.Distance(xx, yy, 0, i, j, 0, 99)
                                If dist <= a Then
                                    LocType = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(i, j).Location).Type).cityLevel + 1
                                    ' Clamps the divisor to at least 1, so a cityLevel of -1 or
                                    ' lower cannot divide by zero or give a negative score.
                                    If LocType < 1 Then LocType = 1
                                    score = CInt((dist * 1000) / LocType)
                                    sl.Add(game.Data.MapObj(0).HexObj(i, j).Location, score, 0, 0, 0, 0, 0, True, False)

                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        If sl.Counter > -1 Then
            ' Entry 0 after sorting is taken as the winner. The token's [[1,x,y]] payload matches
            ' the code-1 branch in Click, which jumps the map to that hex.
            sl.SortHighSpeed()
            dist = sl.Id(0)
            Return "<<" & game.Data.LocObj(dist).Name & ";Town closest to Commander;" & game.Data.LocObj(dist).Name & " is located at " & game.Data.LocObj(dist).X.ToString & "," & game.Data.LocObj(dist).Y.ToString & ". Click to jump here.[[1," & game.Data.LocObj(dist).X.ToString & "," & game.Data.LocObj(dist).Y.ToString & "]]>>"

        End If

        Return "Far from any town"
    End Function

    ''' <summary>
    ''' Rebuilds the paper in this order: parse the key variables, choose the style and sender, work
    ''' out the subject and date strings, size and tile the paper, then render either the letter or
    ''' the dashboard and register their mouse regions. Call it again after the message or turn
    ''' changes. It replaces paper without disposing the earlier one.
    ''' </summary>
    Public Sub MakeBitmap()

        If IsNothing(keyVarsString) Then keyVarsString = ""
        Dim pos1 As Integer
        Dim title1 As String
        Dim g As Graphics
        Dim hh As Integer
        Dim hh2 As Integer
        Dim nextvar As String = ""
        Dim ii, ii2 As Integer
        Dim mesText1 As String
        Dim pp As Integer
        Dim myKeyVars As New Dictionary(Of String, String)
        Dim Title3 As String
        Dim title2 As String
        Dim tList1 As Integer
        Dim ValueCheck As Boolean
        Dim PlayerCentric As Boolean
        Dim bleed As Integer
        Dim GermanStyle As Boolean = False
        Dim SovietStyle As Boolean = False
        Dim TempTitle As String
        Dim HighestOfficer As Integer
        Dim worldLocText As String
        Dim titleString As String
        Dim calc1 As Integer
        Dim TempString As String
        Dim gv1 As New Date
        Dim SizeOfString As SizeF
        SizeOfString = Nothing

        ' Parses keyVarsString into myKeyVars. For example, "<type#dashboard><hisID#12>" gives
        ' type=dashboard and hisID=12. A segment without '#' is ignored, a repeated key keeps its
        ' last value, and parsing stops at the first '<' that has no matching '>'.
        pos1 = 1
        If keyVarsString.Length > 1 Then
            Do
                tList1 = InStr(pos1, keyVarsString, "<")
                If tList1 = 0 Then Exit Do
                pos1 = InStr(tList1 + 1, keyVarsString, ">")
                If pos1 = 0 Then Exit Do
                Dim tCom As String = Mid(keyVarsString, tList1 + 1, pos1 - tList1 - 1)
                ii = InStr(1, tCom, "#")
                If ii > 0 Then
                    Dim tCom1 As String
                    Dim tCom2 As String
                    tCom1 = Left(tCom, ii - 1)
                    tCom2 = Mid(tCom, ii + 1)
                    myKeyVars(tCom1) = tCom2
                End If
                ' Moves the search start past the '>' just found, so the next InStr finds the
                ' following '<'.
                pos1 = pos1 + 1
            Loop

        End If

        ' Drops regions left over from an earlier MakeBitmap, so stale hotspots cannot survive a
        ' rebuild.
        ClearMouse()


        PlayerCentric = False
        ValueCheck = False

        ' Only the exact value "dashboard" switches to the dashboard layout. Any other type value
        ' renders the letter.
        If myKeyVars.ContainsKey("type") Then
            If myKeyVars("type") = "dashboard" Then
                PlayerCentric = True
                ValueCheck = True
            End If
        End If


        ' The regime name is compared case-insensitively. Any other name falls back by turn: turn
        ' 0 uses the German style and all other turns use the Soviet style. The style only picks
        ' the emblem drawn on the letter.
        If game.Data.RegimeObj(game.Data.Turn).Name.ToLower = "german" Then
            GermanStyle = True
        ElseIf game.Data.RegimeObj(game.Data.Turn).Name.ToLower = "soviet" Then
            SovietStyle = True
        Else
            If game.Data.Turn = 0 Then

                GermanStyle = True
            Else
                SovietStyle = True
            End If
        End If


        ' The default sender is the highest officer. A hisID key overrides it only when
        ' GetHistoricalUnitByID finds a unit. Otherwise the default stays.
        HighestOfficer = GetHighestOfficer()
        If Not IsNothing(myKeyVars) Then
            If myKeyVars.ContainsKey("hisID") Then
                ii = myKeyVars("hisID")
                ii2 = game.HandyFunctionsObj.GetHistoricalUnitByID(ii)
                If ii2 > -1 Then HighestOfficer = ii2
            End If
        End If

        title1 = ""
        mesText1 = game.Data.RegimeObj(game.Data.Turn).MessString(mesNr)
        ' Computed in both layouts, though only the letter header prints it.
        worldLocText = GetLocation(HighestOfficer)


        bleed = 0

        ' A stored MesName longer than one character is used as the title. Otherwise the title
        ' falls back to the message's first line, cut to 50 characters plus "...", or to its first
        ' 50 characters plus "..." when there is no line break.
        If game.Data.RegimeObj(game.Data.Turn).MesName(mesNr).Length > 1 Then
            TempTitle = game.Data.RegimeObj(game.Data.Turn).MesName(mesNr)
        Else

            ii = InStr(game.Data.RegimeObj(game.Data.Turn).MessString(mesNr), vbCrLf)

            If IsNothing(ii) Or ii <= 0 Then
                TempTitle = Left(game.Data.RegimeObj(game.Data.Turn).MessString(mesNr), 50) & "..."
            Else
                TempTitle = Left(game.Data.RegimeObj(game.Data.Turn).MessString(mesNr), ii)
                If Len(TempTitle) > 50 Then
                    TempTitle = Left(TempTitle, 50) & "..."
                End If
            End If


        End If

        titleString = TempTitle
        ' The subject is limited to 31 characters, and a "." is added unless the cut ends on a
        ' space. For example, a 40-character title becomes 31 characters plus "." (32 in total).
        If titleString.Length > 31 Then
            titleString = Left(titleString, 31)
            If Right(titleString, 1) <> " " Then
                titleString &= "."
            End If
        End If
        SizeOfString = New SizeF

        ' Builds the date text in one of three ways: a fixed TurnString, "Round N", or a calendar
        ' date. The calendar date starts from StartData and advances per round. With
        ' AlternateRound -1 and AlternateRound2 > -1, each round adds AlternateRound2 hours. For
        ' example, a start at hour 6 with 12-hour rounds puts round 3 at +24 hours, still 6:00.
        ' Otherwise each round adds AlternateRound days, and 31 means one calendar month.
        If game.Data.TurnString.Length > 0 Then
            TempTitle = game.Data.TurnString
        ElseIf game.Data.AlternateRound = -1 Then
            TempTitle = "Round " & Str(game.Data.Round)
            If game.Data.AlternateRound2 > -1 Then
                ' New Date is 1 January of year 1, so adding Year-1, Month-1 and Day-1 lands
                ' exactly on the start date. gv1 also seeds the dashboard's weather forecast
                ' dates, so it keeps whatever this branch computed.
                gv1 = New Date
                gv1 = gv1.AddYears(game.Data.StartData.Year - 1)
                gv1 = gv1.AddMonths(game.Data.StartData.Month - 1)
                gv1 = gv1.AddDays(game.Data.StartData.Day - 1)
                gv1 = gv1.AddHours(game.Data.StartData.Hour)
                Dim tSpan As New TimeSpan(0, ((game.Data.Round - 1) * game.Data.AlternateRound2), 0, 0)
                gv1 = gv1.Add(tSpan)
                TempTitle = Trim(Str(gv1.Day)) & " " & Left(game.HandyFunctionsObj.GetMonth(gv1.Month), 3) & ", " & Trim(Str(gv1.Year)) & ", " & Trim(Str(gv1.Hour)) & ":00"
            End If
        Else
            gv1 = New Date
            gv1 = gv1.AddYears(game.Data.StartData.Year - 1)
            gv1 = gv1.AddMonths(game.Data.StartData.Month - 1)
            gv1 = gv1.AddDays(game.Data.StartData.Day - 1)
            If game.Data.AlternateRound = 31 Then
                gv1 = gv1.AddMonths((game.Data.Round - 1) * 1)
            Else
                Dim tSpan As New TimeSpan(((game.Data.Round - 1) * game.Data.AlternateRound), 0, 0, 0)
                gv1 = gv1.Add(tSpan)
            End If
            TempTitle = Trim(Str(gv1.Day)) & " " & game.HandyFunctionsObj.GetMonth(gv1.Month) & ", " & Trim(Str(gv1.Year))
        End If
        title2 = TempTitle


        g = Graphics.FromImage(OwnBitmap)
        ' Adds 200 to the measured body height to leave room for the letter's header, portrait and
        ' signature.
        ii = DoJustCheckHeight()
        ii += 200
        ' Works out the paper height. For example, with Height 400 and ii 500, maxY starts at 500.
        ' Since 500 > 350, it gains Min(250,150) = 150 and becomes 650, which rounds down to 600.
        ' The dashboard starts from a fixed 600 but gets the same extra growth.
        maxY = Height
        If maxY < Height Then maxY = Height
        If maxY < ii Then maxY = ii
        If PlayerCentric = True Then maxY = 600
        If ii > Height - 50 Then
            maxY += Math.Min(250, ii - (Height - 50))
        End If
        ' Rounds down to whole 100-pixel rows, so the top, middle and bottom tiles cover the paper
        ' with nothing left over.
        maxY = maxY - (maxY Mod 100)
        If maxY < 100 Then maxY = 100
        curY = 0
        ' The paper width matches the slice Paint later copies: Width-30 when scrolling with the
        ' actual width, 540 for the fixed layout, and Width when the scrollbar is blocked.
        If alwaysBlockScrollBar = False Then
            If useActualWidth Then

                If Not alwaysBlockScrollBar Then
                    paper = New Bitmap(Width - 30, maxY, Imaging.PixelFormat.Format32bppPArgb)
                Else
                    paper = New Bitmap(Width, maxY, Imaging.PixelFormat.Format32bppPArgb)
                End If

            Else
                paper = New Bitmap(540, maxY, Imaging.PixelFormat.Format32bppPArgb)
            End If
        Else
            paper = New Bitmap(Width, maxY, Imaging.PixelFormat.Format32bppPArgb)
        End If

        ' Uses the same DPI as the other bitmaps here, so images drawn onto the paper keep their
        ' pixel sizes.
        paper.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g.Dispose()
        g = Graphics.FromImage(paper)
        If alwaysBlockScrollBar = False Then


            If useActualWidth Then

                ' bleed is the stretched tile width. It keeps 30 pixels free for the scrollbar
                ' column.
                bleed = Width
                If alwaysBlockScrollBar = False Then
                    bleed = bleed - 30
                End If
                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK1, 0), 0, 0, bleed, 100)
                ' Tiles the paper with a top piece at 0, middle pieces at each 100 up to maxY-200,
                ' and a bottom piece at maxY-100. For maxY 600 the middles go at 100 to 400. For
                ' maxY 100 or 200 no middle is drawn, and at 100 the bottom tile covers the top
                ' one. SourceCopy replaces pixels rather than blending them.
                For i = 100 To maxY - 101 Step 100
                    g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK2, 0), 0, i, bleed, 100)
                Next
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK3, 0), 0, maxY - 100, bleed, 100)
                g.CompositingMode = Drawing2D.CompositingMode.SourceOver

            Else

                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                ' Same tiling at the tiles' native size for the fixed 540-pixel paper.
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK1, 0), 0, 0)
                For i = 100 To maxY - 101 Step 100
                    g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK2, 0), 0, i)
                Next
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK3, 0), 0, maxY - 100)
                g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            End If
        End If


        If Not PlayerCentric Then

            'Remove title
            ii = InStr(mesText1, titleString)
            If ii > 0 Then
                mesText1 = Mid(mesText1, titleString.Length)

                ii = InStr(mesText1, vbCrLf)
                If ii = 1 Then
                    mesText1 = Mid(mesText1, vbCrLf.Length + 1)

                End If
                ii = InStr(mesText1, vbCrLf)
                If ii = 1 Then
                    mesText1 = Mid(mesText1, vbCrLf.Length + 1)

                End If

            End If

            ' Each PP, AP and VP becomes a "<<shown;title;text>>" token, which TextAreaClass2
            ' turns into a tooltip region.
            mesText1 = mesText1.Replace("PP", "<<PP;PP;Political Points. Allows you to do various actions and play cards.>>")
            mesText1 = mesText1.Replace("AP", "<<AP;AP;Action Points. Allows units to move and attack.>>")
            mesText1 = mesText1.Replace("VP", "<<VP;VP;Victory Points. Owning them allow you to win the game.>>")

            ' Header lines are indented by ten spaces. title2 is rebuilt here into the full
            ' header, and the date computed above is read back from TempTitle.
            ii = 10
            Title3 = Space(ii) & "FROM: "
            If HighestOfficer > -1 Then
                Title3 &= game.Data.HistoricalUnitObj(HighestOfficer).CommanderName
            Else
                Title3 &= "High Command"
            End If
            Title3 &= vbCrLf
            title2 = Title3 & Space(ii) & "FROM: "
            title2 &= worldLocText
            title2 &= vbCrLf
            title2 &= Space(ii) & "DATE: "
            title2 &= TempTitle
            title2 &= vbCrLf
            title2 &= Space(ii) & "SUBJECT: "
            title2 &= titleString
            title2 &= vbCrLf & vbCrLf & vbCrLf
            title2 &= "Commander," & vbCrLf & vbCrLf

            ' The header goes in front of the body. title2 is then reused to build the closing and
            ' signature.
            mesText1 = title2 & mesText1
            title2 = ""


            title2 &= vbCrLf & vbCrLf
            title2 &= "With utmost respect," & vbCrLf

            If HighestOfficer > -1 Then
                title2 &= game.Data.HistoricalUnitObj(HighestOfficer).CommanderName & vbCrLf
                ' The signature links to the commander's HQ with payload [[2,ID,0]]. In Click,
                ' code 2 resolves the historical ID, with 0 as the second lookup argument, and
                ' selects that unit on the map.
                title2 &= "<<" & game.Data.HistoricalUnitObj(HighestOfficer).Name & ";Commanders HQ;Click to jump here[[2," & game.Data.HistoricalUnitObj(HighestOfficer).ID.ToString & ",0]]>>"
            Else
                title2 &= "High Command"
            End If
            mesText1 &= title2


            ' Draws the portrait at (12,20), scaled to 80 pixels wide with its aspect ratio kept.
            ' For example, a 100x125 sprite is drawn 80x100.
            hh = 12
            ii = 20
            If HighestOfficer > -1 Then
                hh2 = game.Data.HistoricalUnitObj(HighestOfficer).CommanderSpriteID

                If hh2 > -1 Then
                    ii2 = 80
                    calc1 = CInt((ii2 / BitmapStore.GetWidth(hh2, 0)) * BitmapStore.Getheight(hh2, 0))
                    g.DrawImage(BitmapStore.GetBitmap(hh2, 0), hh, ii, ii2, calc1)
                End If

            End If

            hh = 0
            ii = 0

            ' Lays the text out twice. The first pass measures with 99 rows. The second builds
            ' exactly Ceiling(height/16) rows at the 16-pixel line height, paints them and copies
            ' the result to the paper's top-left. For example, 530 pixels needs 34 rows.
            Dim mytext2 As New TextAreaClass2(game, Width - 30, 99, game.BradatroFont4b, mesText1, 16, Nothing, -1, -1, True, True, 1, False, 0, 0, 0, 0, False, True, False, True, False, True)
            hh2 = mytext2.HeightUsed
            mytext2.Dispose()
            mytext2 = Nothing
            mytext2 = New TextAreaClass2(game, Width - 30, CInt(Math.Ceiling(hh2 / 16)), game.BradatroFont4b, mesText1, 16, Nothing, -1, -1, True, True, 1, False, 0, 0, 0, 0, False, True, False, True, False, False)
            mytext2.Paint()
            g.DrawImage(mytext2.OwnBitmap, hh, ii)
            ' Rebuilds the region list from the text area's regions, offset by the paper position
            ' of the text, which is (0,0) here, so the link tokens become clickable.
            ClearMouse()
            For t = 0 To mytext2.MouseCounter
                mytext2.MouseRect(t).X += hh
                mytext2.MouseRect(t).Y += ii
                AddMouse(mytext2.MouseRect(t), mytext2.MouseTitle(t), mytext2.MouseText(t), mytext2.MouseData(t), mytext2.MouseType(t), mytext2.MouseSL(t))
            Next
            Dim GFX As Bitmap
            ' The emblem is loaded from disk on every rebuild, drawn 40 pixels in from the right
            ' edge and 10 down, then disposed because loadBmp hands ownership to the caller.
            If GermanStyle Then
                GFX = loadBmp("eastmodgraphics/eagle.png")
            Else
                GFX = loadBmp("eastmodgraphics/hammer.png")
            End If

            g.DrawImage(GFX, Width - (GFX.Width + 40), 10)
            GFX.Dispose()


        End If


        ' The dashboard is drawn at fixed offsets inside a 500-pixel-wide layout. Each section
        ' heading is a fading gradient bar. All numbers cover only the current regime
        ' (game.Data.Turn).
        If PlayerCentric Then
            hh = 0
            ii = 0
            ClearMouse()
            ii += 15
            DrawMod.DrawTextColouredConsole(g, "Dashboard Report", game.BradatroFont4b, hh + 15, ii, Color.Black)
            ii += 20
            DrawMod.DrawBlockGradient(g, hh, ii, 500, 20, Color.FromArgb(62, 127, 106, 0), Color.FromArgb(0, 127, 106, 0))
            DrawMod.DrawTextColouredConsole(g, "Victory Progress".ToUpper, game.BradatroFont4, hh + 15, ii + 1, Color.Black)
            ii += 23

            'VICTORY PROGRESS
            Title3 = Helper_DrawDashboardVP()
            DrawMod.DrawTextColouredConsoleMultiline(g, Title3, game.BradatroFont4c, hh + 15, ii, Color.Black, 500, 300, False)
            ii += 90


            DrawMod.DrawBlockGradient(g, hh, ii, 500, 20, Color.FromArgb(62, 127, 106, 0), Color.FromArgb(0, 127, 106, 0))
            DrawMod.DrawTextColouredConsole(g, "Logistics".ToUpper, game.BradatroFont4, hh + 15, ii + 1, Color.Black)
            ii += 5
            ' A static frame image is drawn at (xxxx,yyyy). All the logistics numbers below are
            ' placed at fixed offsets from that corner to fit into its boxes.
            Dim bitmapNr As Bitmap = loadBmp("eastmodgraphics/dc5_uiElement1.png")
            g.DrawImage(bitmapNr, hh, ii)
            bitmapNr.Dispose()
            Dim xxxx As Integer = hh
            Dim yyyy As Integer = ii
            Dim sipSupplyOnStart As Integer = 0
            Dim sipFuelOnStart As Integer = 0
            Dim sipSupplyArrived As Integer = 0
            Dim sipFuelArrived As Integer = 0
            Dim sipSupplyOutSources As Integer = 0
            Dim sipSupplyOutBase As Integer = 0
            Dim sipFuelOutSources As Integer = 0
            Dim sipFuelOutBase As Integer = 0

            Dim sipSuppliesNeeded As Integer = 0
            Dim sipSupplyEmerg As Integer = 0
            Dim sipFuelNeeded As Integer = 0
            Dim sipFuelEmerg As Integer = 0

            ' Totals stock and flow figures only for supply-source locations standing on hexes the
            ' current regime owns.
            For i = 0 To game.Data.LocCounter
                If game.Data.MapObj(0).HexObj(game.Data.LocObj(i).X, game.Data.LocObj(i).Y).Regime = game.Data.Turn Then

                    If game.Data.LocTypeObj(game.Data.LocObj(i).Type).isSupplySource Then
                        sipSupplyOnStart += game.Data.LocObj(i).supply
                        sipFuelOnStart += game.Data.LocObj(i).fuel
                        sipSupplyArrived += game.Data.LocObj(i).supplyIn
                        sipFuelArrived += game.Data.LocObj(i).fuelIn
                        sipSupplyOutSources += game.Data.LocObj(i).supplyOutUnits
                        sipSupplyOutBase += game.Data.LocObj(i).supplyOutBases
                        sipFuelOutSources += game.Data.LocObj(i).fuelOutUnits
                        sipFuelOutBase += game.Data.LocObj(i).fuelOutBases
                    End If

                End If
            Next

            ' Totals requests and receipts only for the current regime's units whose PreDef is -1.
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = game.Data.Turn Then

                    sipSuppliesNeeded += game.Data.UnitObj(i).SupplyInReq
                    sipSupplyEmerg += game.Data.UnitObj(i).SupplyIn
                    sipFuelNeeded += game.Data.UnitObj(i).FuelRequested
                    sipFuelEmerg += game.Data.UnitObj(i).FuelReceived

                End If
            Next

            Dim supplyProblemsHeading As String = "No"
            Dim supplyProblemsPercentage As String = ""
            Dim xx As Integer
            Dim slliId As Integer
            ' RuleVar(499) names the string list that holds per-unit logistics problem ticks. A
            ' list narrower than 12 columns is rejected, and the section then shows "Not this
            ' version".
            slliId = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(499))
            Dim xticks As Integer = 0
            Dim unitproblemsTicks As Integer = 0
            Dim trafficProblemsTicks As Integer = 0
            Dim trafficDistanceProblemsTicks = 0
            If slliId > -1 Then
                If game.Data.StringListObj(slliId).Width < 12 Then slliId = -1
            End If

            If slliId > -1 Then

                For i = 0 To game.Data.StringListObj(slliId).Length
                    ' Column 3 packs a historical unit and a second lookup value as
                    ' value*10+digit. For example, 1234 splits into 123 and 4.
                    xx = Val(game.Data.StringListObj(slliId).Data(i, 3))

                    hh = Math.Floor(xx / 10)

                    hh2 = xx - hh * 10

                    ii = game.HandyFunctionsObj.GetUnitByHistorical(hh, hh2)
                    If ii > -1 Then
                        If game.Data.UnitObj(ii).Regime = game.Data.Turn Then
                            ' Columns 12 to 15 hold the tick counts of the four problem causes.
                            ' They are added up only for units that currently belong to the
                            ' current regime.
                            unitproblemsTicks += Val(game.Data.StringListObj(slliId).Data(i, 12))
                            xticks += Val(game.Data.StringListObj(slliId).Data(i, 13))
                            trafficProblemsTicks += Val(game.Data.StringListObj(slliId).Data(i, 14))
                            trafficDistanceProblemsTicks += Val(game.Data.StringListObj(slliId).Data(i, 15))
                        End If
                    End If

                Next
            End If

            Dim maxTicks As Integer = xticks + unitproblemsTicks + trafficProblemsTicks + trafficDistanceProblemsTicks
            ' Clamped to at least 1, so each percentage below divides safely when there are no
            ' ticks.
            If maxTicks < 1 Then maxTicks = 1

            Dim supplyProblemsExplanation As String = ""
            ' The heading names the largest cause. Ties go to Shortage, then Traffic, then
            ' Traf-Dist, then Distance. For example, ticks of 5 (unit), 10 (distance), 3 (traffic)
            ' and 2 (traffic-distance) give a total of 20, so the heading is "Distance" at 50%.
            If unitproblemsTicks >= Math.Max(Math.Max(xticks, trafficProblemsTicks), trafficDistanceProblemsTicks) Then
                supplyProblemsHeading = "Shortage"
                ii = CInt((unitproblemsTicks / maxTicks) * 100)
                supplyProblemsPercentage = ii.ToString & "% "
            ElseIf trafficProblemsTicks >= Math.Max(Math.Max(unitproblemsTicks, xticks), trafficDistanceProblemsTicks) Then
                supplyProblemsHeading = "Traffic"
                ii = CInt((trafficProblemsTicks / maxTicks) * 100)
                supplyProblemsPercentage = ii.ToString & "% "
            ElseIf trafficDistanceProblemsTicks >= Math.Max(Math.Max(unitproblemsTicks, trafficProblemsTicks), xticks) Then
                supplyProblemsHeading = "Traf-Dist"
                ii = CInt((trafficDistanceProblemsTicks / maxTicks) * 100)
                supplyProblemsPercentage = ii.ToString & "% "

            Else
                supplyProblemsHeading = "Distance"
                ii = CInt((xticks / maxTicks) * 100)
                supplyProblemsPercentage = ii.ToString & "% "

            End If
            supplyProblemsExplanation &= "The reasons why supply and/or fuel did not arrive at units:" & vbCrLf & vbCrLf
            supplyProblemsExplanation &= "-Shortage at Supply Source: " & (CInt((unitproblemsTicks / maxTicks) * 100)).ToString & "% " & vbCrLf
            supplyProblemsExplanation &= "-Distance from Supply Source (is too far): " & (CInt((xticks / maxTicks) * 100)).ToString & "% " & vbCrLf
            supplyProblemsExplanation &= "-Traffic congestion problems: " & (CInt((trafficProblemsTicks / maxTicks) * 100)).ToString & "% " & vbCrLf
            ' The traffic-distance line appears only when RuleVar(724) is positive, although that
            ' category always counts toward the total and the heading.
            If game.Data.RuleVar(724) > 0 Then
                supplyProblemsExplanation &= "-Traffic-Distance problems: " & (CInt((trafficDistanceProblemsTicks / maxTicks) * 100)).ToString & "% "
            End If

            If slliId = -1 Then
                supplyProblemsHeading = "Not this"
                supplyProblemsPercentage = "version"
                supplyProblemsExplanation = "Games started next version will be displayed."
            End If

            Dim shownSupply As Integer
            Dim shownFuel As Integer

            hh = xxxx + 54

            ii = yyyy + 75
            DrawMod.DrawTextColouredConsoleCenter(g, sipSupplyArrived.ToString & " sup", game.BradatroFont4b, hh, ii, Color.Black)
            DrawMod.DrawTextColouredConsoleCenter(g, sipFuelArrived.ToString & " fuel", game.BradatroFont4b, hh, ii + 14, Color.Black)
            AddMouse(New Rectangle(hh - 90, ii - 80, 160, 122), "Deliveries from hinterland", "Supply and fuel that was delivered to your supply sources.", -1, 0, Nothing)

            ' The source stock shown is the start-of-turn supply plus everything sent out to units
            ' and bases.
            shownSupply = sipSupplyOutBase + sipSupplyOutSources + sipSupplyOnStart
            shownFuel = sipFuelOutBase + sipFuelOutSources + sipFuelOnStart

            hh = xxxx + 175

            ii = yyyy + 75
            DrawMod.DrawTextColouredConsoleCenter(g, shownSupply.ToString & " sup", game.BradatroFont4b, hh, ii, Color.Black)
            DrawMod.DrawTextColouredConsoleCenter(g, shownFuel.ToString & " fuel", game.BradatroFont4b, hh, ii + 14, Color.Black)
            AddMouse(New Rectangle(hh - 90, ii - 80, 160, 122), "Supply source stocks", "Supply and fuel that was available at supply source (at start of turn) for delivery to units.", -1, 0, Nothing)

            shownSupply = sipSupplyOutSources
            shownFuel = sipFuelOutSources

            hh = xxxx + 175

            ii = yyyy + 162

            DrawMod.DrawTextColouredConsoleCenter(g, shownSupply.ToString & " sup", game.BradatroFont4b, hh, ii, Color.Black)
            DrawMod.DrawTextColouredConsoleCenter(g, shownFuel.ToString & " fuel", game.BradatroFont4b, hh, ii + 14, Color.Black)
            AddMouse(New Rectangle(hh - 90, ii - 80, 160, 122), "Supply delivered", "Supply and fuel that were sent out from the supply sources.", -1, 0, Nothing)

            shownSupply = sipSuppliesNeeded
            shownFuel = sipFuelNeeded

            hh = xxxx + 311

            ii = yyyy + 75
            DrawMod.DrawTextColouredConsoleCenter(g, shownSupply.ToString & " sup", game.BradatroFont4b, hh, ii, Color.Black)
            DrawMod.DrawTextColouredConsoleCenter(g, shownFuel.ToString & " fuel", game.BradatroFont4b, hh, ii + 14, Color.Black)
            AddMouse(New Rectangle(hh - 90, ii - 80, 160, 122), "Unit requests", "Supply and fuel requested by units.", -1, 0, Nothing)

            ' Percentage of requested supply that arrived, with Max(1) guarding against zero
            ' requests. For example, 300 received out of 400 requested shows 75%.
            shownSupply = CInt((sipSupplyEmerg / Math.Max(1, sipSuppliesNeeded)) * 100)
            shownFuel = CInt((sipFuelEmerg / Math.Max(1, sipFuelNeeded)) * 100)



            hh = xxxx + 311
            ii = yyyy + 162

            ' A combined supply-plus-fuel arrival percentage. It picks the frame colour of the
            ' problems box below.
            hh2 = CInt(((sipSupplyEmerg + sipFuelEmerg) / Math.Max(1, sipSuppliesNeeded + sipFuelNeeded)) * 100)

            DrawMod.DrawTextColouredConsoleCenter(g, shownSupply.ToString & "% sup", game.BradatroFont4b, hh, ii, Color.Black)
            DrawMod.DrawTextColouredConsoleCenter(g, shownFuel.ToString & "% fuel", game.BradatroFont4b, hh, ii + 14, Color.Black)
            AddMouse(New Rectangle(hh - 90, ii - 80, 160, 122), "Supply % arrived", "The percentage of supply and fuel that was requested by the units that actually arrived.", -1, 0, Nothing)

            ' Missing amounts are requested minus received, so they can go negative when more
            ' arrived than was asked for.
            shownSupply = (sipSuppliesNeeded - sipSupplyEmerg)
            shownFuel = (sipFuelNeeded - sipFuelEmerg)

            hh = xxxx + 452

            ii = yyyy + 75

            DrawMod.DrawTextColouredConsoleCenter(g, shownSupply.ToString & " sup", game.BradatroFont4b, hh, ii, Color.Black)
            DrawMod.DrawTextColouredConsoleCenter(g, shownFuel.ToString & " fuel", game.BradatroFont4b, hh, ii + 14, Color.Black)
            AddMouse(New Rectangle(hh - 90, ii - 80, 160, 114), "Missing supplies", "The supply and fuel points that did not arrive at the units.", -1, 0, Nothing)

            hh = xxxx + 452

            ii = yyyy + 115
            ' The frame colour steps through five bands of the combined percentage: up to 5, 25,
            ' 50 and 90, then above 90.
            If hh2 <= 5 Then
                DrawMod.DrawRectangle(g, hh - 50, ii - 5, 100, 45, 0, 0, 0, 150, 2)
            ElseIf hh2 <= 25 Then
                DrawMod.DrawRectangle(g, hh - 50, ii - 5, 100, 45, 155, 0, 0, 150, 2)
            ElseIf hh2 <= 50 Then
                DrawMod.DrawRectangle(g, hh - 50, ii - 5, 100, 45, 0, 155, 155, 150, 2)
            ElseIf hh2 <= 90 Then
                DrawMod.DrawRectangle(g, hh - 50, ii - 5, 100, 45, 155, 155, 0, 150, 2)
            Else
                DrawMod.DrawRectangle(g, hh - 50, ii - 5, 100, 45, 0, 155, 0, 150, 2)
            End If

            DrawMod.DrawTextColouredConsoleCenter(g, supplyProblemsHeading, game.BradatroFont4c, hh, ii, Color.Black)
            DrawMod.DrawTextColouredConsoleCenter(g, "problems", game.BradatroFont4c, hh, ii + 12, Color.Black)
            DrawMod.DrawTextColouredConsoleCenter(g, supplyProblemsPercentage.ToUpper, game.BradatroFont4c, hh, ii + 24, Color.Black)
            AddMouse(New Rectangle(hh - 80, ii - 1, 160, 50), "Logistical Problems", supplyProblemsExplanation, -1, 0, Nothing)

            ' The weather block starts 215 pixels below the logistics frame. yyyy is moved there
            ' so the reinforcement block can share the same top.
            ii = yyyy
            ii += 215
            yyyy = ii
            DrawMod.DrawBlockGradient(g, xxxx, ii, 240, 20, Color.FromArgb(62, 127, 106, 0), Color.FromArgb(0, 127, 106, 0))
            DrawMod.DrawTextColouredConsole(g, "Weather".ToUpper, game.BradatroFont4, xxxx + 15, ii + 1, Color.Black)
            ii += 25
            Dim WxxOffset As Integer = 50
            xx = xxxx - WxxOffset + 33

            ' These two weather-library string lists map a temperature index and a weather index
            ' to display names. Column 2 of the temperature list is the short label drawn under
            ' each icon.
            Dim TempString1 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("VR Weather Library", 10, 0, 0))

            Dim TempString2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("VR Weather Library", 11, 0, 0))

            Dim pp1 As New Date
            pp1 = gv1
            Dim weatherName As String
            Dim temperatureName As String
            Dim certainty As Integer
            hh = -1

            ' Draws ten forecast slots, five per row and 50 pixels apart. Slot 0 reads the current
            ' weatherType and temperatureType. Slot N reads weather_plusN_weather and
            ' weather_plusN_temp. Each slot's date is gv1 advanced by AlternateRound2 hours per
            ' slot.
            For pp = 0 To 9
                hh += 1
                xx += WxxOffset

                hh2 = pp1.Day
                TempString = hh2.ToString & Left(game.HandyFunctionsObj.GetMonth(pp1.Month).ToLower, 3)
                DrawMod.DrawTextColouredConsoleCenter(g, TempString, game.BradatroFont4c, xx, ii, Color.Black)
                hh2 = pp1.Hour
                TempString = hh2.ToString & "h"
                titleString = "Round " & (game.Data.Round + hh).ToString & " - " & pp1.Day.ToString & " " & game.HandyFunctionsObj.GetMonth(pp1.Month) & " - " & pp1.Hour.ToString & ":00"

                DrawMod.DrawTextColouredConsoleCenter(g, TempString, game.BradatroFont4c, xx, ii + 15, Color.Black)
                If hh = 0 Then
                    ii2 = game.EventRelatedObj.CheckLibVarGlobal("VR Weather Library", "weatherType", 0, 0)
                End If
                If hh > 0 Then
                    ii2 = game.EventRelatedObj.CheckLibVarGlobal("VR Weather Library", "weather_plus" & (hh).ToString & "_weather", 0, 0)
                End If
                weatherName = game.Data.StringListObj(TempString2).GetData(0, ii2, 1)

                DrawMod.DrawBlock(g, xx - 12, ii + 28, 24, 17, 0, 0, 0, 200)

                certainty = game.Data.FindEventPic(0, "VR Weather Library")
                ' The icon column is the weather index plus 3, with cells 24 pixels wide in the
                ' weather library's event picture. certainty briefly holds that picture's index.
                ii2 += 3
                DrawMod.DrawSimplePart2(g, (BitmapStore.GetBitmap(game.Data.EventPicNr(certainty), 0)), New Rectangle(ii2 * 24, 0, 24, 16), New Rectangle(xx - 12, ii + 28, 24, 16))

                If hh = 0 Then
                    ii2 = game.EventRelatedObj.CheckLibVarGlobal("VR Weather Library", "temperatureType", 0, 0)
                End If
                If hh > 0 Then
                    ii2 = game.EventRelatedObj.CheckLibVarGlobal("VR Weather Library", "weather_plus" & (hh).ToString & "_temp", 0, 0)
                End If
                TempString = game.Data.StringListObj(TempString1).GetData(0, ii2, 2)
                temperatureName = game.Data.StringListObj(TempString1).GetData(0, ii2, 1)
                TempString = TempString.Replace(" ", "")
                DrawMod.DrawTextColouredConsoleCenter(g, TempString, game.BradatroFont4c, xx, ii + 45, Color.Black)

                certainty = 0
                If hh > 0 Then
                    certainty = game.EventRelatedObj.CheckLibVarGlobal("VR Weather Library", "weather_plus" & (hh).ToString & "_certainty", 0, 0)
                End If
                ' The current slot always shows 100%. Later slots show 100 minus their stored
                ' weather_plusN_certainty value.
                certainty = 100 - certainty
                If hh = 0 Then certainty = 100

                TempString = certainty.ToString & "%"
                pp1 = pp1.AddHours(game.Data.AlternateRound2)

                AddMouse(New Rectangle(xx - 24, ii, 48, 60), "Weather " & titleString, "Temperature Type: " & temperatureName & vbCrLf & vbCrLf & "Weather Type: " & weatherName & vbCrLf & vbCrLf & "Certainty: " & TempString & vbCrLf, -1, 0, Nothing)

                ' After the fifth slot, x resets to the row start and the next five slots are
                ' drawn 70 pixels lower.
                If pp = 4 Then
                    xx = xxxx - WxxOffset + 33
                    ii += 70
                End If


            Next

            'Reinforcements
            xx = xxxx + 273
            ii = yyyy
            DrawMod.DrawBlockGradient(g, xx, ii, 270, 20, Color.FromArgb(62, 127, 106, 0), Color.FromArgb(0, 127, 106, 0))
            DrawMod.DrawTextColouredConsole(g, "Reinforcement Units".ToUpper, game.BradatroFont4, xx + 15, ii + 1, Color.Black)
            ii += 25
            Dim listX As Integer = xx
            Dim listY As Integer = ii

            ' Gathers upcoming reinforcements from three sources into CoreList. The Weight holds
            ' the round and Data1 holds the kind: 0 = scheduled, 2 = AP penalty, 1 = card. This
            ' source is VR Basic Lib list 50: column 0 is the regime, columns 1 and 2 are
            ' historical units (column 2 preferred), column 3 is the arrival round, and column 9
            ' is an optional custom name. Only rounds after the current one are listed.
            Dim slListNr As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("VR Basic Lib", 50, 0, 0))
            title2 = ""
            xx = 0
            Dim CoreList As New SimpleStringList
            For i = 0 To game.Data.StringListObj(slListNr).Length
                ii = Val(game.Data.StringListObj(slListNr).Data(i, 0))
                ii2 = Val(game.Data.StringListObj(slListNr).Data(i, 1))
                hh = Val(game.Data.StringListObj(slListNr).Data(i, 2))
                hh2 = Val(game.Data.StringListObj(slListNr).Data(i, 3))
                TempString = game.Data.StringListObj(slListNr).Data(i, 9)
                titleString = ""
                If ii = game.Data.Turn Then
                    If hh2 > game.Data.Round Then
                        If hh > 0 Then
                            titleString = game.Data.HistoricalUnitObj(hh).Name
                        ElseIf ii2 > 0 Then
                            titleString = game.Data.HistoricalUnitObj(ii2).Name
                        End If
                        If TempString.Length > 1 Then
                            titleString = TempString
                        End If

                        CoreList.Add(titleString, hh2, 0, 0, 0, 0, 0, False, False)
                    End If
                End If


            Next

            ' List 63 adds units whose AP penalty is active now: the start round in column 2 is at
            ' most the current round, the end round in column 3 is later, and column 5 is at least
            ' 100. They are listed with the end round plus one.
            Dim slListNr2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("VR Basic Lib", 63, 0, 0))
            For i = 0 To game.Data.StringListObj(slListNr2).Length
                ii = Val(game.Data.StringListObj(slListNr2).Data(i, 0))
                ii2 = Val(game.Data.StringListObj(slListNr2).Data(i, 1))
                hh = Val(game.Data.StringListObj(slListNr2).Data(i, 2))
                hh2 = Val(game.Data.StringListObj(slListNr2).Data(i, 3))
                pp = Val(game.Data.StringListObj(slListNr2).Data(i, 5))
                TempString = game.Data.StringListObj(slListNr2).Data(i, 9)
                titleString = ""
                If ii = game.Data.Turn Then
                    If hh2 > game.Data.Round And hh <= game.Data.Round And pp >= 100 Then
                        If ii2 > 0 Then
                            titleString = game.Data.HistoricalUnitObj(ii2).Name
                        End If

                        CoreList.Add(titleString, hh2 + 1, 2, 0, 0, 0, 0, False, False)
                    End If
                End If

            Next

            Dim ListNr As Integer = Val(game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("vr_logic_lib", 1, 0, 0)))
            Dim ListNr2 As Integer = Val(game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("vr_logic_lib", 5, 0, 0)))


            ' List 76 holds card-triggered reinforcements. Column 1 is a logic condition. Only
            ' rows mentioning "TURN==<current turn>", compared case-insensitively, are tested.
            slListNr = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("VR Basic Lib", 76, 0, 0))


            Dim condString As String
            For i = 0 To game.Data.StringListObj(slListNr).Length
                condString = game.Data.StringListObj(slListNr).Data(i, 1)
                If condString.Length > 1 Then
                    tList1 = -1
                    If InStr(condString.ToLower, ("TURN==" & game.Data.Turn.ToString).ToLower) > 0 Then
                        ' The condition is tried against each of the next 99 rounds by temporarily
                        ' writing the round into the shared ROUND variable of the logic list. The
                        ' first round that passes is kept. This happens only when ROUND currently
                        ' holds a positive value.
                        nextvar = game.Data.StringListObj(ListNr).GetData(0, "ROUND", 1)
                        If CInt(Val(nextvar)) > 0 Then

                            For ii = game.Data.Round + 1 To game.Data.Round + 99
                                game.Data.StringListObj(ListNr).SetData(0, "ROUND", 1, ii, False)
                                ii2 = game.EventRelatedObj.CheckLogicStringStart(game.Data.StringListObj(ListNr).ID, game.Data.StringListObj(ListNr2).ID, condString, 0, Nothing)
                                If ii2 > 0 Then
                                    tList1 = ii
                                    Exit For
                                End If

                            Next
                            ' Restores ROUND to its real value. The list is shared game data, and
                            ' leaving a trial round there would change later logic checks.
                            game.Data.StringListObj(ListNr).SetData(0, "ROUND", 1, CInt(Val(nextvar)), False)
                            If tList1 > 0 Then
                                ' Columns 2 to 4 can each name one historical unit to list. Column
                                ' 6 is the card's PP cost, shown in the entry. Column 5 becomes
                                ' Data3, a direction code from 1 to 8.
                                ii = Val(game.Data.StringListObj(slListNr).Data(i, 2))
                                ii2 = Val(game.Data.StringListObj(slListNr).Data(i, 3))
                                hh = Val(game.Data.StringListObj(slListNr).Data(i, 4))
                                pp = Val(game.Data.StringListObj(slListNr).Data(i, 5))
                                hh2 = Val(game.Data.StringListObj(slListNr).Data(i, 6))
                                If ii > 0 Then
                                    titleString = game.Data.HistoricalUnitObj(ii).Name
                                    CoreList.Add(titleString, tList1, 1, hh2, pp, 0, 0, False, False)
                                End If

                                If ii2 > 0 Then
                                    titleString = game.Data.HistoricalUnitObj(ii2).Name
                                    CoreList.Add(titleString, tList1, 1, hh2, pp, 0, 0, False, False)
                                End If

                                If hh > 0 Then
                                    titleString = game.Data.HistoricalUnitObj(hh).Name
                                    CoreList.Add(titleString, tList1, 1, hh2, pp, 0, 0, False, False)
                                End If

                            End If
                        End If
                    End If

                End If

            Next


            CoreList.Sort()
            title2 = ""
            xx = 0
            ' Each entry prints as a "-name" line and then a detail line with the round, the card
            ' cost or AP note, and an optional compass direction. Listing stops after 12 entries
            ' with "and more later..." only when CoreList.Counter is above 12, which means 14 or
            ' more entries. With exactly 13, all are printed.
            For i = 0 To CoreList.Counter
                title2 &= "-" & CoreList.Id(i) & vbCrLf
                If CoreList.Data1(i) = 1 Then
                    title2 &= " (card " & CoreList.Data2(i).ToString & "pp,rnd " & CoreList.Weight(i).ToString
                ElseIf CoreList.Data1(i) = 2 Then
                    title2 &= " (AP penalty stops on rnd " & CoreList.Weight(i).ToString
                Else
                    title2 &= " (rnd " & CoreList.Weight(i).ToString
                End If


                ' Only Data3 values 1 to 8 add a direction. Lists 50 and 63 pass 0, so their
                ' entries never get one.
                If CoreList.Data3(i) >= 0 Then
                    If CoreList.Data3(i) = 1 Then
                        title2 &= ",north"
                    End If
                    If CoreList.Data3(i) = 2 Then
                        title2 &= ",north-east "
                    End If
                    If CoreList.Data3(i) = 3 Then
                        title2 &= ",east"
                    End If
                    If CoreList.Data3(i) = 4 Then
                        title2 &= ",south-east"
                    End If
                    If CoreList.Data3(i) = 5 Then
                        title2 &= ",south"
                    End If
                    If CoreList.Data3(i) = 6 Then
                        title2 &= ",south-west"
                    End If
                    If CoreList.Data3(i) = 7 Then
                        title2 &= ",west"
                    End If
                    If CoreList.Data3(i) = 8 Then
                        title2 &= ",north-west"
                    End If

                End If
                title2 &= ")" & vbCrLf
                xx += 1
                If xx > 11 And CoreList.Counter > 12 Then
                    titleString = "and more later..."
                    title2 &= "-" & titleString & vbCrLf
                    Exit For
                End If

            Next

            If title2 = "" Then title2 = "-None planned"

            DrawMod.DrawTextColouredConsoleMultiline(g, title2, game.BradatroFont4c, listX + 10, listY, Color.Black, 270, 400, False)


        End If

        g.Dispose()


    End Sub

    ''' <summary>
    ''' Loads an image under BitmapStore.GraphicsPath, after FileNameOverride, and redraws it into a
    ''' new 32bpp premultiplied bitmap with this program's DPI. The copy lets the file stream and
    ''' the decoded image be closed, because a GDI+ bitmap read from a stream needs that stream to
    ''' stay open. The caller owns and must dispose the returned bitmap.
    ''' </summary>
    Public Function loadBmp(ByVal s As String) As Bitmap

        s = BitmapStore.FileNameOverride(BitmapStore.GraphicsPath & s)

        Dim fs As New System.IO.FileStream(s, IO.FileMode.Open, IO.FileAccess.Read)
        Dim bmp1 As Bitmap = CType(Bitmap.FromStream(fs), Bitmap)
        Dim NewBitmap As New Bitmap(bmp1.Width, bmp1.Height, Imaging.PixelFormat.Format32bppPArgb)
        Dim NewGraph As Graphics = Graphics.FromImage(NewBitmap)
        NewGraph.DrawImage(bmp1, New Rectangle(0, 0, bmp1.Width, bmp1.Height))
        NewGraph.Dispose()
        NewGraph = Nothing
        NewBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        fs.Close()
        fs.Dispose()
        fs = Nothing

        bmp1.Dispose()
        bmp1 = Nothing
        Return NewBitmap

    End Function

    ''' <summary>
    ''' Composes the visible frame in three layers: the saved background, then a Height-tall slice
    ''' of paper starting at curY, then the scrollbar when the content is taller than the view.
    ''' Scrolling never re-renders the paper. Only this copy changes.
    ''' </summary>
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim t1 As Integer
        Dim ss As SizeF
        ss = Nothing

        g = Graphics.FromImage(OwnBitmap)
        Dim tY As Integer


        ' Moves every hotspot by the scroll change. For example, when curY goes from 0 to 40, tY
        ' is -40 and each region moves up 40, staying over its text.
        If lastY <> curY Then
            tY = lastY - curY
            For i = 0 To MouseCounter
                MouseRect(i).Y += tY
            Next
            lastY = curY
        End If
        ' Restores the background first with SourceCopy, so transparent parts of the paper show
        ' the original backdrop instead of the previous frame.
        If Not IsNothing(backbitmap) Then

            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        If alwaysBlockScrollBar = False Then


            If useActualWidth Then

                If Not alwaysBlockScrollBar Then
                    ' The source rectangle starts at (0,curY), which is how scrolling shows a
                    ' different part of the paper.
                    g.DrawImage(paper, New Rectangle(0, 0, Width - 30, Height), New Rectangle(0, curY, Width - 30, Height), GraphicsUnit.Pixel)
                Else
                    g.DrawImage(paper, New Rectangle(0, 0, Width, Height), New Rectangle(0, curY, Width, Height), GraphicsUnit.Pixel)
                End If

            Else

                g.DrawImage(paper, New Rectangle(0, 0, 540, Height), New Rectangle(0, curY, 540, Height), GraphicsUnit.Pixel)

            End If
        Else
            g.DrawImage(paper, New Rectangle(0, 0, Width, Height), New Rectangle(0, curY, Width, Height), GraphicsUnit.Pixel)
        End If

        If Not alwaysBlockScrollBar Then
            If maxY > Height Then
                t1 = Width - 20
                ' The thumb position is scaled from curY over the 16-pixel-shorter track and
                ' starts after the 8-pixel up arrow. For example, with Height 400, maxY 600 and
                ' curY 100, the result is 384*0.5+8 = 200. It is clamped to Height-16.
                tY = CInt(((Height - 16) * (curY / (maxY - Height))) + 8)
                If tY > Height - 16 Then
                    tY = Height - 16
                End If

                ' The track is a 4-pixel slice of LISTBACK stretched to full height, with 3-pixel
                ' caps drawn top and bottom. The arrows and the thumb are then drawn over it.
                DrawSimplePart2(g, (BitmapStore.GetBitmap(TGame.LISTBACK, 0)), New Rectangle(0, 3, 20, 4), New Rectangle(t1, 3, 20, Height))
                DrawSimplePart2(g, (BitmapStore.GetBitmap(TGame.LISTBACK, 0)), New Rectangle(0, 0, 20, 3), New Rectangle(t1, 0, 20, 3))
                DrawSimplePart2(g, (BitmapStore.GetBitmap(TGame.LISTBACK, 0)), New Rectangle(0, 7, 20, 3), New Rectangle(t1, Height - 8, 20, 3))
                DrawSimple(g, (BitmapStore.GetBitmap(TGame.LISTUP, 0)), t1, 0)
                DrawSimple(g, (BitmapStore.GetBitmap(TGame.LISTDOWN, 0)), t1, Height - 8)
                DrawSimple(g, (BitmapStore.GetBitmap(TGame.LISTBLOCK, 0)), t1, tY)
            End If
        End If

        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Scrolls down 20 pixels, clamped at the last full view. It does nothing when everything
    ''' already fits.
    ''' </summary>
    Public Overrides Sub ShiftDown()
        If maxY > Height Then
            curY += 20
            If curY > (maxY - Height) Then
                curY = maxY - Height
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls up 20 pixels, clamped at the top. It does nothing when everything already fits.
    ''' </summary>
    Public Overrides Sub ShiftUp()
        If maxY > Height Then
            curY -= 20
            If 0 > curY Then
                curY = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ends a scrollbar drag. It returns 1 when a drag or base-class scroll state was active and
    ''' has now been cleared, and -1 otherwise.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        If clickscroll = 1 Or Scroller = True Then
            clickscroll = 0
            Scroller = False
            Return 1
        End If
        Return -1
    End Function


    ''' <summary>
    ''' Runs the action of every link region that contains the point, all of them and not just the
    ''' first, then handles scrollbar clicks. Link clicks outside the scrollbar fall through to the
    ''' function's default return value of 0.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim xx As Integer
        Dim i As Integer
        Dim u As Integer
        Dim hisNr As Single
        Dim hisNr2 As Single
        Dim unitNr As Integer
        Dim currentID As Integer
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then

                    If Not IsNothing(MouseSL(i)) Then

                        ' Code 1 jumps the map to hex (Id(1),Id(2)). It clears the unit selection,
                        ' raises interfaceCue 2, recentres through SetcornerXY2 and resets
                        ' TempCoordList.
                        If MouseSL(i).Id(0) = 1 Then

                            game.EditObj.interfaceCue = 2
                            game.EditObj.UnitSelected = -1
                            game.SelectX = MouseSL(i).Id(1)
                            game.SelectY = MouseSL(i).Id(2)
                            game.HandyFunctionsObj.SetcornerXY2(-1, -1, False)
                            game.EditObj.TempCoordList = New CoordList()

                        End If

                        If MouseSL(i).Id(0) = 2 Then
                            'commander jump to
                            hisNr = MouseSL(i).Id(1)
                            hisNr2 = MouseSL(i).Id(2)
                            unitNr = -1
                            If hisNr > 0 Then
                                xx = game.HandyFunctionsObj.GetHistoricalUnitByID(hisNr)
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(xx, hisNr2)
                            End If
                            If unitNr > -1 Then

                                game.EditObj.interfaceCue = 2
                                currentID = 0

                                ' An X of -1 marks a unit carried by another, so the map centres
                                ' on the carrier given by OnBoard.
                                If game.Data.UnitObj(unitNr).X > -1 Then
                                    game.SelectX = game.Data.UnitObj(unitNr).X
                                    game.SelectY = game.Data.UnitObj(unitNr).Y
                                Else
                                    game.SelectX = game.Data.UnitObj(game.Data.UnitObj(unitNr).OnBoard).X
                                    game.SelectY = game.Data.UnitObj(game.Data.UnitObj(unitNr).OnBoard).Y
                                End If


                                ' Rotates the hex's unit list one place at a time, moving the last
                                ' unit to the front, until the chosen unit is at index 0. For
                                ' example, [a,b,c] with target c becomes [c,a,b] after one pass.
                                While game.Data.MapObj(currentID).HexObj(game.SelectX, game.SelectY).UnitList(0) <> unitNr

                                    hisNr = game.Data.MapObj(currentID).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter)
                                    currentID = 0
                                    If game.Data.MapObj(currentID).HexObj(game.SelectX, game.SelectY).UnitCounter > 0 Then
                                        For u = game.Data.MapObj(currentID).HexObj(game.SelectX, game.SelectY).UnitCounter To 1 Step -1
                                            game.Data.MapObj(currentID).HexObj(game.SelectX, game.SelectY).UnitList(u) = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(u - 1)

                                        Next
                                    End If
                                    game.Data.MapObj(currentID).HexObj(game.SelectX, game.SelectY).UnitList(0) = hisNr

                                End While
                                game.EditObj.UnitSelected = unitNr
                                game.HandyFunctionsObj.SetcornerXY2(-1, -1, False)
                                game.EditObj.TempCoordList = New CoordList()

                            End If
                        End If


                    End If

                End If
            End If
        Next
        If alwaysBlockScrollBar = False Then
            If maxY > Height Then
                ' The right 20 pixels form the scrollbar. The top 8 pixels act as the up arrow and
                ' the bottom 8 as the down arrow, each moving 20 pixels. Anywhere else jumps the
                ' view to that point of the track and starts a drag.
                If x > Width - 20 Then
                    If y >= 0 And y <= 8 Then
                        curY -= 20
                        clickscroll = 0
                        If 0 > curY Then
                            curY = 0
                        End If
                        Return -1
                    End If
                    If y > Height - 8 Then
                        curY += 20
                        clickscroll = 0
                        If curY > (maxY - Height) Then
                            curY = maxY - Height
                        End If
                        Return -1
                    End If
                    clickscroll = 1
                    Scroller = True
                    ' Maps the track position to a scroll offset. For example, with Height 400,
                    ' maxY 600 and y 200, the result is 200*(192/384) = 100. It is clamped to the
                    ' valid range.
                    curY = CInt((maxY - Height) * ((y - 8) / (Height - 16)))
                    If 0 > curY Then
                        curY = 0
                    End If
                    If curY > (maxY - Height) Then
                        curY = maxY - Height
                    End If
                    Return -1
                End If
            End If
        End If


    End Function


    ''' <summary>
    ''' While a drag is active, it moves curY the same way a track click does and returns True so
    ''' the caller repaints. Otherwise it returns False.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean

        If Not alwaysBlockScrollBar Then
            If clickscroll = 1 Then
                clickscroll = 1
                Scroller = True
                clickscroll = 1
                Scroller = True
                curY = CInt((maxY - Height) * ((y - 8) / (Height - 16)))
                If 0 > curY Then
                    curY = 0
                End If
                If curY > (maxY - Height) Then
                    curY = maxY - Height
                End If
                Return True

            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Builds the player-facing victory summary line. It reads the victory settings from VR Basic
    ''' Lib variables, adds up regime1's hex VP plus a casualty-ratio adjustment, places that total
    ''' into one of five stages, and describes the gap to the next threshold from the current
    ''' player's side. It returns Nothing when neither victory regime is above 0.
    ''' </summary>
    Public Function Helper_DrawDashboardVP() As String

        With game.Data
            Dim tString As String
            Dim campString As String

            Dim line As String
            Dim regime1 As Integer
            Dim regime2 As Integer
            Dim tnr As Integer
            Dim i As Integer
            Dim j As Integer
            Dim optimumVP As Integer
            Dim optimumVP2 As Integer
            Dim casualtiesModifier As Integer
            Dim casualtiesModifier2 As Integer
            Dim majorVictoryA As Integer
            Dim minorVictoryA As Integer
            Dim majorVictoryB As Integer
            Dim minorVictoryB As Integer
            Dim VictoryCasualtyDivider As Integer
            Dim casualtyBasedVP As Integer
            Dim roundLimit As Integer
            Dim roundLimit2 As String
            Dim storage As Integer
            Dim hhh As Integer
            Dim yy1 As String
            Dim vpStage As Integer
            Dim vpStage2 As Integer
            Dim vpStage3 As Integer
            Dim VPname As String
            Dim VPname2 As String
            Dim yy4 As Integer
            Dim drawColor As Color
            Dim roundLimit2b As Integer

            line = "VictoryRegimeA"
            tnr = .FindLibVar(line, "VR Basic Lib")
            regime1 = -1

            If tnr > -1 Then regime1 = game.Data.LibVarObj(tnr).value
            line = "VictoryRegimeB"
            tnr = .FindLibVar(line, "VR Basic Lib")
            regime2 = -1

            If tnr > -1 Then regime2 = game.Data.LibVarObj(tnr).value
            ' Regime 0 counts as not set here. If neither regime is above 0, there is nothing to
            ' report.
            If regime1 <= 0 And regime2 <= 0 Then
                Return Nothing
            End If
            line = "VictoryMajorA"
            tnr = .FindLibVar(line, "VR Basic Lib")
            majorVictoryA = -1
            If tnr > -1 Then majorVictoryA = game.Data.LibVarObj(tnr).value
            line = "VictoryMinorA"
            tnr = .FindLibVar(line, "VR Basic Lib")
            minorVictoryA = -1
            If tnr > -1 Then minorVictoryA = game.Data.LibVarObj(tnr).value
            line = "VictoryMajorB"
            tnr = .FindLibVar(line, "VR Basic Lib")
            majorVictoryB = -1
            If tnr > -1 Then majorVictoryB = game.Data.LibVarObj(tnr).value
            line = "VictoryMinorB"
            tnr = .FindLibVar(line, "VR Basic Lib")
            minorVictoryB = -1
            If tnr > -1 Then minorVictoryB = game.Data.LibVarObj(tnr).value
            line = "VictoryCasualtyDivider"
            tnr = .FindLibVar(line, "VR Basic Lib")
            VictoryCasualtyDivider = 0
            If tnr > -1 Then VictoryCasualtyDivider = game.Data.LibVarObj(tnr).value
            line = "VictoryLastRound"
            tnr = .FindLibVar(line, "VR Basic Lib")
            roundLimit = 0
            If tnr > -1 Then roundLimit = game.Data.LibVarObj(tnr).value
            ' The casualty adjustment is regime1's kills, scaled by regime2's casualtyModifier
            ' percent, minus the mirrored figure for regime2. It is then floored by
            ' VictoryCasualtyDivider. For example, 1000 kills at 50% gives 500, minus 300 gives
            ' 200, and /100 gives +2. A difference of -250 gives Int(-2.5) = -3.
            optimumVP = game.EventRelatedObj.CheckRegimeKills(regime1, -1, -1, 1)
            casualtiesModifier = Val(game.EventRelatedObj.CheckLibVarRegime(regime2, "VR Basic Lib", "casualtyModifier", 0))
            If casualtiesModifier > 0 Then
                optimumVP = CInt(optimumVP * (casualtiesModifier / 100))
            End If
            optimumVP2 = game.EventRelatedObj.CheckRegimeKills(regime2, -1, -1, 1)
            casualtiesModifier2 = Val(game.EventRelatedObj.CheckLibVarRegime(regime1, "VR Basic Lib", "casualtyModifier", 0))
            If casualtiesModifier2 > 0 Then
                optimumVP2 = CInt(optimumVP2 * (casualtiesModifier2 / 100))
            End If
            casualtyBasedVP = optimumVP - optimumVP2
            storage = 0
            If VictoryCasualtyDivider > 0 Then

                casualtyBasedVP = CInt(Int(casualtyBasedVP / VictoryCasualtyDivider))
                storage = casualtyBasedVP
            End If

            Dim tvp1 As Integer = 0
            Dim tvp2 As Integer = 0
            Dim tvp3 As Integer = 0
            ' Adds up hex VP across the whole map, separately for regime1 and regime2.
            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    tvp1 += game.Data.MapObj(0).HexObj(i, j).VP
                    If regime1 = game.Data.MapObj(0).HexObj(i, j).Regime Then
                        tvp2 += game.Data.MapObj(0).HexObj(i, j).VP
                    End If
                    If regime2 = game.Data.MapObj(0).HexObj(i, j).Regime Then
                        tvp3 += game.Data.MapObj(0).HexObj(i, j).VP
                    End If
                Next
            Next
            vpStage = 0
            vpStage2 = 0
            vpStage3 = 0
            ' hhh keeps the plain hex VP before the casualty adjustment is added, for the
            ' explanatory text.
            hhh = tvp2
            tvp2 += storage
            ' Stages use regime1's total. Stage 1 is at or above majorA, 2 at or above minorA, 3
            ' above minorB, 4 above majorB, and 5 otherwise. For example, with thresholds
            ' 100/80/40/20 and 50 VP, the stage is 3 (draw) and vpStage2 = 30 VP short of a minor
            ' victory. vpStage2 and vpStage3 hold the distances quoted in the advice text.
            If game.Data.Turn = regime1 Then
                If tvp2 >= majorVictoryA Then
                    drawColor = Color.GreenYellow
                    vpStage = 1
                    vpStage2 = tvp2 - majorVictoryA
                    vpStage3 = tvp2 - minorVictoryB
                ElseIf tvp2 >= minorVictoryA Then
                    drawColor = Color.Yellow
                    vpStage = 2
                    vpStage2 = tvp2 - minorVictoryA
                    vpStage3 = majorVictoryA - tvp2

                ElseIf tvp2 > minorVictoryB Then
                    vpStage = 3
                    vpStage2 = minorVictoryA - tvp2
                    drawColor = Color.LightBlue
                ElseIf tvp2 > majorVictoryB Then
                    vpStage = 4
                    drawColor = Color.Orange
                    vpStage2 = minorVictoryB - tvp2
                    vpStage3 = minorVictoryA - tvp2

                Else
                    vpStage = 5
                    drawColor = Color.Red
                    vpStage2 = majorVictoryB - tvp2
                    vpStage3 = minorVictoryA - tvp2

                End If
            Else

                ' Same stage bands when the current player is not regime1. Only the colours are
                ' mirrored, and vpStage3 is measured to different thresholds.
                If tvp2 >= majorVictoryA Then
                    vpStage = 1
                    drawColor = Color.Red
                    vpStage2 = tvp2 - majorVictoryA
                    vpStage3 = tvp2 - minorVictoryB
                ElseIf tvp2 >= minorVictoryA Then
                    vpStage = 2
                    drawColor = Color.Orange
                    vpStage2 = tvp2 - minorVictoryA
                    vpStage3 = tvp2 - minorVictoryB
                ElseIf tvp2 > minorVictoryB Then
                    vpStage = 3
                    vpStage2 = minorVictoryA - tvp2
                    drawColor = Color.LightBlue
                    vpStage3 = minorVictoryA - tvp2
                ElseIf tvp2 > majorVictoryB Then
                    vpStage = 4
                    drawColor = Color.Yellow
                    vpStage2 = minorVictoryB - tvp2
                    vpStage3 = tvp2 - majorVictoryB
                Else

                    vpStage = 5
                    drawColor = Color.GreenYellow
                    vpStage2 = majorVictoryB - tvp2
                    vpStage3 = majorVictoryB - tvp2

                End If

            End If
            VPname = ""
            VPname2 = ""
            tString = game.Data.RegimeObj(regime1).Name & " has " & tvp2.ToString & " VP. "

            If storage < 0 Then
                tString = tString & "Was modified with " & storage.ToString & " VP for excess losses. (hex VP=" & hhh.ToString & ")"
            ElseIf storage > 0 Then
                tString = tString & "Was modified with +" & storage.ToString & " VP for good loss ratio. (hex VP=" & hhh.ToString & ")"
            End If
            tString &= vbCrLf & vbCrLf

            If vpStage = 1 Then
                tString &= "That means current VP results in '" & game.Data.RegimeObj(regime1).Name & " Major Victory' "
                VPname = game.Data.RegimeObj(regime1).Name & " Major Victory"
                VPname2 = "Major Victory"
            ElseIf vpStage = 2 Then
                tString &= "That means current VP results in '" & game.Data.RegimeObj(regime1).Name & " Minor Victory' "
                VPname = game.Data.RegimeObj(regime1).Name & " Minor Victory"
                VPname2 = "Minor Victory"
            ElseIf vpStage = 3 Then
                tString &= "That means current VP results in 'Draw' "
                VPname = "Draw"
                VPname2 = "Draw"
            ElseIf vpStage = 4 Then
                tString &= "That means current VP results in '" & game.Data.RegimeObj(regime2).Name & " Minor Victory' "
                VPname = game.Data.RegimeObj(regime2).Name & " Minor Victory"
                VPname2 = "Minor Victory"
            ElseIf vpStage = 5 Then
                tString &= "That means current VP results in '" & game.Data.RegimeObj(regime2).Name & " Major Victory' "
                VPname = game.Data.RegimeObj(regime2).Name & " Major Victory"
                VPname2 = "Major Victory"
            End If
            roundLimit2 = ""
            If game.Data.AlternateRound2 > -1 Then
                Dim gv1 As New Date
                gv1 = gv1.AddYears(game.Data.StartData.Year - 1)
                gv1 = gv1.AddMonths(game.Data.StartData.Month - 1)
                gv1 = gv1.AddDays(game.Data.StartData.Day - 1)
                gv1 = gv1.AddHours(game.Data.StartData.Hour)
                Dim tSpan2 As New TimeSpan(0, ((roundLimit - 1) * game.Data.AlternateRound2), 0, 0)
                gv1 = gv1.Add(tSpan2)
                roundLimit2 = Trim(Str(gv1.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(gv1.Month), 3) & " " & Trim(Str(gv1.Year)) & " " & Trim(Str(gv1.Hour)) & ":00"
            End If


            If game.Data.Winner > -1 Then
                VPname = "Game won by " & game.Data.RegimeObj(game.Data.Winner).Name
                tString = game.Data.RegimeObj(regime1).Name & " currently has " & tvp2.ToString & " VP. "
                If casualtyBasedVP > 0 Then
                    tString &= vbCrLf & "Which includes +" & casualtyBasedVP.ToString & " VP for casualty ratio. (hex VP=" & hhh.ToString & ")"


                End If
                If casualtyBasedVP < 0 Then
                    tString &= vbCrLf & "Which includes " & casualtyBasedVP.ToString & " VP for casualty ratio. (hex VP=" & hhh.ToString & ")"
                End If
            ElseIf game.Data.PbemDrawGame > 0 Then
                VPname = "Game was a draw"
                tString = game.Data.RegimeObj(regime1).Name & " currently has " & tvp2.ToString & " VP. "
                If casualtyBasedVP > 0 Then
                    tString &= vbCrLf & "Which includes +" & casualtyBasedVP.ToString & " VP for casualty ratio. (hex VP=" & hhh.ToString & ")"
                End If
                If casualtyBasedVP < 0 Then
                    tString &= vbCrLf & "Which includes " & casualtyBasedVP.ToString & " VP for casualty ratio. (hex VP=" & hhh.ToString & ")"
                End If
            Else
                roundLimit2b = (roundLimit + 1) - game.Data.Round
                If roundLimit2b > 0 Then
                    VPname &= " in " & roundLimit2b.ToString & " rounds"
                End If

                tString &= vbCrLf & "when game ends after the last round on " & roundLimit2 & "." & vbCrLf & "(round " & roundLimit.ToString & ")."
                tString &= vbCrLf & vbCrLf


                If regime1 = game.Data.Turn Then
                    tString &= "If " & game.Data.RegimeObj(regime1).Name & " has " & majorVictoryA.ToString & " or more VP it is a Major " & game.Data.RegimeObj(regime1).Name & " Victory. (GREEN)" & vbCrLf
                    tString &= "If " & game.Data.RegimeObj(regime1).Name & " has " & minorVictoryA.ToString & " or more VP it is a Minor " & game.Data.RegimeObj(regime1).Name & " Victory. (YELLOW)" & vbCrLf
                    tString &= "If " & game.Data.RegimeObj(regime1).Name & " has " & minorVictoryB.ToString & " or less VP it is a Minor " & game.Data.RegimeObj(regime2).Name & " Victory. (ORANGE)" & vbCrLf
                    tString &= "If " & game.Data.RegimeObj(regime1).Name & " has " & majorVictoryB.ToString & " or less VP it is a Major " & game.Data.RegimeObj(regime2).Name & " Victory. (RED)" & vbCrLf
                Else

                    tString &= "If " & game.Data.RegimeObj(regime1).Name & " has " & majorVictoryA.ToString & " or more VP it is a Major " & game.Data.RegimeObj(regime1).Name & " Victory. (RED)" & vbCrLf
                    tString &= "If " & game.Data.RegimeObj(regime1).Name & " has " & minorVictoryA.ToString & " or more VP it is a Minor " & game.Data.RegimeObj(regime1).Name & " Victory. (ORANGE)" & vbCrLf
                    tString &= "If " & game.Data.RegimeObj(regime1).Name & " has " & minorVictoryB.ToString & " or less VP it is a Minor " & game.Data.RegimeObj(regime2).Name & " Victory. (YELLOW)" & vbCrLf
                    tString &= "If " & game.Data.RegimeObj(regime1).Name & " has " & majorVictoryB.ToString & " or less VP it is a Major " & game.Data.RegimeObj(regime2).Name & " Victory. (GREEN)" & vbCrLf

                End If

            End If
            line = ""
            campString = game.Data.RegimeObj(game.Data.Turn).Name
            yy1 = ""
            If game.Data.Turn = 0 Then
                yy1 = game.Data.RegimeObj(1).Name
            ElseIf game.Data.Turn = 1 Then
                yy1 = game.Data.RegimeObj(0).Name
            End If
            ' Rounds left, counting this one. For example, a last round of 30 during round 28
            ' gives 3.
            yy4 = roundLimit + 1 - game.Data.Round

            ' Advice for a regime1 player. Stage 5 quotes the VP needed to cut the enemy to a
            ' minor victory (vpStage2) and to reach its own minor victory (vpStage3). Stage 1
            ' quotes how many VP can be lost while keeping the major victory.
            If vpStage = 5 And regime1 = game.Data.Turn Then
                line &= yy1 & " Major Victory if game ends now. We currently own " & tvp2.ToString & " VP. We need " & vpStage2.ToString & " more VP to reduce the enemy victory to a minor one. "
                line &= "We need " & vpStage3.ToString & " more VP to claim our own minor victory. "
                line &= "Including this round we have " & yy4.ToString & " rounds left to accomplish this."
            ElseIf vpStage = 4 And regime1 = game.Data.Turn Then

                line &= yy1 & " Minor Victory if game ends now. We currently own " & tvp2.ToString & " VP. We need " & vpStage3.ToString & " more VP to claim our own minor victory. "
                line &= "Including this round we have " & yy4.ToString & " rounds left to accomplish this."

            ElseIf vpStage = 3 And regime1 = game.Data.Turn Then
                line &= "Draw if game ends now. We currently own " & tvp2.ToString & " VP. We need " & vpStage2.ToString & " more VP to claim our own minor victory. "
            ElseIf vpStage = 2 And regime1 = game.Data.Turn Then
                line &= campString & " Minor Victory if game ends now. We currently own " & tvp2.ToString & " VP. We need " & vpStage3.ToString & " more VP to claim our a major victory. "
                line &= "Including this round we have " & yy4.ToString & " rounds left to accomplish this."
            ElseIf vpStage = 1 And regime1 = game.Data.Turn Then
                line &= campString & " Major Victory if game ends now. We currently own " & tvp2.ToString & " VP. We can maximum lose " & vpStage2.ToString & " VP if we want to keep a major victory. "
                line &= "Including this round we have " & yy4.ToString & " rounds left to accomplish this."
            End If

            ' Advice for a regime2 player. The stage numbers are read from the other side, so
            ' stage 1 is reported as the enemy's major victory. It quotes tvp3, regime2's own hex
            ' VP without the casualty adjustment, while the distances are still measured on
            ' regime1's total.
            If vpStage = 1 And regime2 = game.Data.Turn Then

                line &= yy1 & " Major Victory if game ends now. We currently own " & tvp3.ToString & " VP. We need " & vpStage2.ToString & " more VP to reduce the enemy victory to a minor one. "
                line &= "We need " & vpStage3.ToString & " more VP to claim our own minor victory. "
                line &= "Including this round we have " & yy4.ToString & " rounds left to accomplish this."

            ElseIf vpStage = 2 And regime2 = game.Data.Turn Then

                line &= yy1 & " Minor Victory if game ends now. We currently own " & tvp3.ToString & " VP. We need " & vpStage3.ToString & " more VP to claim our own minor victory. "
                line &= "Including this round we have " & yy4.ToString & " rounds left to accomplish this."

            ElseIf vpStage = 3 And regime2 = game.Data.Turn Then
                line &= "Draw if game ends now. We currently own " & tvp3.ToString & " VP. We need " & vpStage3.ToString & " more VP to claim our own minor victory. "
            ElseIf vpStage = 4 And regime2 = game.Data.Turn Then
                line &= campString & " Minor Victory if game ends now. We currently own " & tvp3.ToString & " VP. We need " & vpStage3.ToString & " more VP to claim our a major victory. "
                line &= "Including this round we have " & yy4.ToString & " rounds left to accomplish this."
            ElseIf vpStage = 5 And regime2 = game.Data.Turn Then
                line &= campString & " Major Victory if game ends now. We currently own " & tvp3.ToString & " VP. We can maximum lose " & vpStage2.ToString & " VP if we want to keep a major victory. "
                line &= "Including this round we have " & yy4.ToString & " rounds left to accomplish this."
            End If

            Return line


        End With
    End Function

End Class
