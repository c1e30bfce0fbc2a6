''' <summary>
''' Modal window in which the player picks a hex whose area code in the current area slot equals the
''' wanted area value, before an action card is played from a regime card slot or a unit's hand. The
''' constructor saves the selection, view corner and selected map so Cancel can restore them, moves
''' the selection to a matching hex and draws the static title, card picture and map frame into
''' OwnBitmap. ViewMessage then builds the map, minimap and buttons, and it runs again after every
''' map or minimap click. HandleMouseClick moves the selection, cancels, or on SELECT stores the hex
''' in AreaX/AreaY, plays the card and clears production that is no longer valid. handleTimer and
''' HandleKeyPress scroll the map by moving the corner within the map bounds, wrapping horizontally
''' on looping maps.
''' </summary>
Public Class MapSelectWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Subpart ids returned by AddSubPart, with 0 meaning no part; okid and cancelid are set back
    ''' to 0 on removal because ViewMessage tests okid = 0 to decide which SELECT button to add.
    ''' </summary>
    Dim okid As Integer
    Dim cancelid As Integer
    Dim oktextid As Integer
    Dim Pic1Id As Integer
    Dim mapid As Integer
    Dim FromMessage As Integer
    ''' <summary>
    ''' Unit captured at construction; it is passed to PlayCardByUnit when a hand card is played.
    ''' </summary>
    Dim UnitSelected As Integer
    ''' <summary>
    ''' Corner as it was on entry, read before the view is moved to the matching hex, and restored
    ''' when SELECT plays a card.
    ''' </summary>
    Dim tcx As Integer
    Dim tcy As Integer
    ''' <summary>
    ''' Snapshot of selection, corner and selected map that Cancel writes back.
    ''' </summary>
    Dim tSelectX As Integer
    Dim tSelectY As Integer
    Dim tSelectMap As Integer
    Dim tCornerX As Integer
    Dim tCornerY As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)
        FromMessage = tGame.EditObj.FromMessage
        tSelectX = game.SelectX
        tSelectY = game.SelectY
        tCornerX = game.CornerX
        tCornerY = game.CornerY
        tSelectMap = game.EditObj.MapSelected


        ' Scans map 0, bounds included, and keeps the matching hex with the smallest X+Y below the
        ' current selection's sum; e.g. with selection (10,10), a match at (3,4) (sum 7) replaces
        ' it, then (2,2) (sum 4) wins. With no match the selection is unchanged.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(i, k).AreaCode(game.EditObj.AreaSlot) = game.EditObj.AreaValue Then
                    If i + k < game.SelectX + game.SelectY Then
                        game.SelectX = i
                        game.SelectY = k
                    End If
                End If
            Next
        Next
        tcx = game.CornerX
        tcy = game.CornerY
        ' Puts the selection 5 columns and 4 rows in from the view's top-left, clamped at 0; e.g.
        ' selection (3,2) gives corner (-2,-2), clamped to (0,0).
        game.CornerX = game.SelectX - 5
        game.CornerY = game.SelectY - 4
        If game.CornerX < 0 Then
            game.CornerX = 0
        End If
        If game.CornerY < 0 Then
            game.CornerY = 0
        End If

        UnitSelected = (game.EditObj.UnitSelected)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        ' Drawn once into OwnBitmap; ViewMessage only adds subparts and never redraws this
        ' background.
        DrawMod.DrawTextPridania2(g, "Select a highlighted hex", game.PridaniaFont1, 50, 43, game.PridaniaColor2, game.PridaniaColor2Shade)


        ' A card slot above -1 shows the current turn regime's ActionCard in that slot; otherwise
        ' the HandCard value is drawn.
        If game.EditObj.DoCardSlot > -1 Then
            Dim bmp As Bitmap = game.CustomBitmapObj.DrawActionCard(game.Data.RegimeObj(game.Data.Turn).ActionCard(game.EditObj.DoCardSlot), -1, False)
            DrawMod.DrawScaled(g, bmp, 685, 210, 267, 400, False)
        Else
            Dim bmp As Bitmap = game.CustomBitmapObj.DrawActionCard(game.EditObj.HandCard, -1, False)
            DrawMod.DrawScaled(g, bmp, 685, 210, 267, 400, False)
        End If
        DrawMod.drawrectangle(g, 49, 79, 602, 582, game.GameCol2.R, game.GameCol2.G, game.GameCol2.B, 255, 1)
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If


        ' The interactive parts are built only after the background is finished and the graphics
        ' object is released.
        ViewMessage()
    End Sub
    ''' <summary>
    ''' Removes any existing subparts and recreates them, so the SELECT button matches the current
    ''' selection; each id is checked before removal, so it can run on first build and on every
    ''' rebuild.
    ''' </summary>
    Public Sub ViewMessage()

        If Pic1Id > 0 Then
            RemoveSubpart(Pic1Id)
        End If

        If okid > 0 Then
            RemoveSubpart(okid)
            okid = 0
        End If
        If cancelid > 0 Then
            RemoveSubpart(cancelid)
            cancelid = 0
        End If
        If oktextid > 0 Then
            RemoveSubpart(oktextid)
        End If
        If mapid > 0 Then
            RemoveSubpart(mapid)
        End If

        ' The temporary coordinate list starts empty for each newly built map part.
        game.EditObj.TempCoordList = New CoordList

        Dim a As Integer = 40
        mapid = AddSubPart(New MapPartClass(600, 580, game, False, 0, False), 50, 80, 600, 580, 0)
        ' SELECT is clickable only when a hex is selected and, on the selected map, that hex
        ' carries the wanted area value; otherwise okid stays 0 from the removal above.
        If game.SelectX > -1 And game.SelectY > -1 Then
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.AreaSlot) = game.EditObj.AreaValue Then
                okid = AddSubPart(New TextButtonPartClass("SELECT", 250, "", OwnBitmap, 695, 627, False, False, 50, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), 695, 627, 250, 50, 1)
            End If
        End If

        ' Without a valid selection a SELECT button with its seventh argument True is added
        ' instead, its id kept in oktextid, which HandleMouseClick does not test.
        If okid = 0 Then
            oktextid = AddSubPart(New TextButtonPartClass("SELECT", 250, "", OwnBitmap, 695, 627, True, False, 50, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), 695, 627, 250, 50, 1)
        End If

        cancelid = AddSubPart(New TextButtonPartClass("Cancel", 200, "", OwnBitmap, 720, 690, False, False, 35, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), 720, 690, 200, 35, 1)
        Me.Pic1Id = AddSubPart(New MiniMapPartClass(game, True, 200, 150, False, False, 600, 580, 0, -1, False, -1, False, False, False, False, -1), 720, 50, 200, 150, 0)


    End Sub

    ''' <summary>
    ''' Hit-tests subparts with strict bounds, so a click exactly on an edge misses; e.g. the map at
    ''' x 50, width 600 takes clicks at x 51 to 649 only. A click inside a part whose id matches no
    ''' case moves on to the next part, and no hit returns an unflagged result.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tReturn As New WindowReturnClass
        Dim a As Integer
        Dim tCoord As Coordinate
        Dim tTurn As Integer
        Dim tPrevX As Integer
        Dim tPrevY As Integer
        If SubPartCounter > -1 Then
            For a = 0 To SubPartCounter
                If x > SubPartX(a) And x < SubPartX(a) + SubPartW(a) Then
                    If y > SubPartY(a) And y < SubPartY(a) + SubPartH(a) Then
                        Select Case SubPartID(a)

                            ' The minimap gets the click in its own coordinates; its return value
                            ' is not used, and the whole view is rebuilt so the new map part
                            ' reflects whatever the click changed.
                            Case Pic1Id
                                tPrevX = game.SelectX
                                tPrevY = game.SelectY
                                tTurn = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)

                                ViewMessage()
                                tReturn.SetFlag(True)
                                Return tReturn

                            Case mapid

                                tPrevX = game.SelectX
                                tPrevY = game.SelectY

                                ' Only an on-map hit moves the selection; the previous hex is
                                ' repainted at alpha 255 so the CounterAlpha that handleTimer
                                ' applies to the selected hex is no longer left on it.
                                tCoord = SubPartList(a).ClickMap(x - SubPartX(a), y - SubPartY(a))
                                If tCoord.onmap = True Then
                                    game.SelectX = tCoord.x
                                    game.SelectY = tCoord.y
                                    If tPrevX > -1 Then

                                        SubPartList(a).PaintCoordinate(Nothing, tPrevX, tPrevY, tCoord.map, 255, Nothing)
                                    End If
                                End If
                                ViewMessage()
                                tReturn.SetFlag(True)
                                Return tReturn
                            ' Cancel writes back the constructor snapshot, clears the area, slot
                            ' and card-slot choices, the temp list and the temp value table, then
                            ' returns one of two commands chosen by OrderType.
                            Case cancelid
                                game.EditObj.AreaX = -1
                                game.EditObj.AreaY = -1
                                game.EditObj.DoCardSlot = -1
                                game.CornerX = tCornerX
                                game.CornerY = tCornerY
                                game.SelectX = tSelectX
                                game.SelectY = tSelectY
                                game.EditObj.AreaSlot = -1
                                game.EditObj.MapSelected = tSelectMap
                                game.EditObj.TempCoordList = New CoordList
                                game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                                If game.EditObj.OrderType = 23 Then
                                    game.EditObj.PopupValue = 14
                                    tReturn.AddCommand(5, 10)
                                    tReturn.SetFlag(True)
                                    Return tReturn
                                Else
                                    tReturn.AddCommand(6, 0)
                                    tReturn.SetFlag(True)
                                    Return tReturn
                                End If

                            Case okid

                                ' AreaX/AreaY take the selection first, so the -1 test below
                                ' catches SELECT with no hex selected.
                                game.EditObj.AreaX = game.SelectX
                                game.EditObj.AreaY = game.SelectY

                                ' Nothing is played unless a card slot or hand card is set;
                                ' otherwise an empty, unflagged result is returned.
                                If game.EditObj.DoCardSlot > -1 Or game.EditObj.HandCard > -1 Then
                                    game.CornerX = tcx
                                    game.CornerY = tcy
                                    If game.EditObj.AreaX = -1 Then
                                        game.EditObj.DoCardSlot = -1
                                        game.EditObj.AreaX = -1
                                        game.EditObj.HandCard = -1
                                        game.EditObj.AreaY = -1

                                        If game.EditObj.OrderType = 23 Then
                                            game.EditObj.PopupValue = 14
                                            tReturn.AddCommand(5, 10)
                                            tReturn.SetFlag(True)
                                            Return tReturn
                                        Else
                                            tReturn.AddCommand(6, 0)
                                            tReturn.SetFlag(True)
                                            Return tReturn
                                        End If
                                    End If

                                    ' Message count before the card is played; if playing adds
                                    ' messages, the window leaves with FromMessage at the new
                                    ' count.
                                    Dim tCounter As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                    ' A hand card takes precedence over DoCardSlot and is played
                                    ' for the captured unit; OrderType 23 selects the PlayCard
                                    ' call with turn, slot and False.
                                    If game.EditObj.HandCard > -1 Then
                                        game.ProcessingObj.PlayCardByUnit(UnitSelected, game.EditObj.HandCard)
                                    Else
                                        If game.EditObj.OrderType = 23 Then
                                            game.ProcessingObj.PlayCard(game.Data.Turn, game.EditObj.DoCardSlot, False)
                                        Else
                                            game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)
                                        End If

                                    End If
                                    ' AreaX, AreaSlot and HandCard are cleared after playing;
                                    ' DoCardSlot is cleared only on the last branch below.
                                    game.EditObj.AreaX = -1
                                    game.EditObj.AreaSlot = -1
                                    game.EditObj.HandCard = -1




                                    ' If playing the card set a game to load, it is loaded here
                                    ' under a wait cursor, with FormRef saved and put back around
                                    ' LoadGameNow, and the window returns at once, skipping the
                                    ' production cleanup.
                                    If Len(game.Data.LoadGame) > 0 Then
                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        Dim ttform As System.Windows.Forms.Form = game.FormRef
                                        game.HandyFunctionsObj.LoadGameNow()
                                        game.FormRef = ttform

                                        game.FormRef.Cursor = Cursors.Default
                                        tReturn.AddCommand(3, 4)
                                        Return tReturn
                                    End If

                                    'Clear production in own cities that can no longer be produced
                                    Dim tDelete As Integer
                                    Dim k As Integer

                                    ' For each location whose hex on the selected map belongs to
                                    ' the current turn's regime, each of its four production slots
                                    ' holding an item that CanProduceItem now rejects is emptied
                                    ' and its remainder and percent are zeroed.
                                    For j = 0 To game.Data.LocCounter
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(j).X, game.Data.LocObj(j).Y).Regime = game.Data.Turn Then
                                            For k = 0 To 3
                                                If game.Data.LocObj(j).Production(k) > -1 Then
                                                    If game.HandyFunctionsObj.CanProduceItem(j, game.Data.Turn, game.Data.LocObj(j).Production(k), -1, False, True).result = False Then
                                                        tDelete += 1
                                                        game.Data.LocObj(j).Production(k) = -1
                                                        game.Data.LocObj(j).ProdPointRemainder(k) = 0
                                                        game.Data.LocObj(j).ProdPercent(k) = 0
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next

                                    ' New messages take priority: PopupValue 0 with FromMessage at
                                    ' the latest count; otherwise the same OrderType split as
                                    ' Cancel applies.
                                    If game.Data.RegimeObj(game.Data.Turn).MessCounter > tCounter Then
                                        game.EditObj.PopupValue = 0
                                        game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                        tReturn.AddCommand(5, 10)
                                        tReturn.SetFlag(True)
                                        Return tReturn
                                    Else
                                        If game.EditObj.OrderType = 23 Then
                                            game.EditObj.PopupValue = 14
                                            tReturn.AddCommand(5, 10)
                                            tReturn.SetFlag(True)
                                            Return tReturn
                                        Else
                                            tReturn.AddCommand(6, 0)
                                            tReturn.SetFlag(True)
                                            game.EditObj.DoCardSlot = -1
                                            Return tReturn
                                        End If
                                    End If
                                Else
                                    Return tReturn
                                End If


                        End Select
                    End If
                End If



            Next
            tReturn.SetFlag(False)
            Return tReturn
        Else

            tReturn.SetFlag(False)
            Return tReturn
        End If

    End Function

    ''' <summary>
    ''' Does nothing while the form is minimized. A pending ScrollDir is consumed and replayed as
    ''' one arrow key per tick (1 as 38, 2 as 39, 3 as 40, 4 as 37).
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim tRet As New WindowReturnClass
        If game.FormRef.WindowState = FormWindowState.Minimized Then
            Return tRet
        End If
        If game.EditObj.ScrollDir = 1 Then
            game.EditObj.ScrollDir = 0
            tRet = HandleKeyPress(38, False)
            Return tRet
        End If
        If game.EditObj.ScrollDir = 2 Then
            game.EditObj.ScrollDir = 0
            tRet = HandleKeyPress(39, False)
            Return tRet
        End If
        If game.EditObj.ScrollDir = 3 Then
            game.EditObj.ScrollDir = 0
            tRet = HandleKeyPress(40, False)
            Return tRet
        End If
        If game.EditObj.ScrollDir = 4 Then
            game.EditObj.ScrollDir = 0
            tRet = HandleKeyPress(37, False)
            Return tRet
        End If

        ' Once Round is above 0, each tick repaints the selected hex with the current CounterAlpha
        ' and redraws the map part.
        If game.Data.Round > 0 Then
            SubPartList(SubpartNr(mapid)).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.CounterAlpha, Nothing)
            PaintCurrentBitmap(mapid)
            tRet.SetFlag(True)
            Return tRet
        End If

        tRet.SetFlag(False)
        Return tRet
    End Function

    ''' <summary>
    ''' Arrow keys use Windows key codes 37 to 40 and move the view corner by one hex; left past
    ''' column 0 is allowed only on looping maps, and up stops at row 0.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional fromtimer As Boolean = False) As WindowReturnClass
        Dim Change As Boolean
        Dim tWidth As Integer
        Dim tHeight As Integer
        Dim newwidth As Integer
        Dim newheight As Integer
        Dim tx As Integer
        Dim ty As Integer

        Dim tReturn As New WindowReturnClass
        Change = False
        tx = game.CornerX
        ty = game.CornerY
        If nr = 39 Then
            game.CornerX = game.CornerX + 1
            Change = True
        End If
        If nr = 37 And (game.CornerX > 0 Or game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True) Then
            game.CornerX = game.CornerX - 1
            If game.CornerX < 0 And game.Data.MapObj(game.EditObj.MapSelected).MapLoop = False Then game.CornerX = 0
            Change = True
        End If

        If nr = 40 Then
            game.CornerY = game.CornerY + 1
            Change = True
        End If
        If nr = 38 And game.CornerY > 0 Then
            game.CornerY = game.CornerY - 1
            If game.CornerY < 0 Then
                game.CornerY = 0
            End If
            Change = True
        End If

        'Now check if you can move that far
        Dim tExtra As Integer = 230
        ' Round 0 reserves 100 more pixels of height, so fewer rows count as visible.
        If game.Data.Round = 0 Then
            tExtra = tExtra + 100
        End If
        ' Visible hexes come from 53 by 48 pixel hexes scaled by Zoom+1; e.g. a 1024 by 768 bitmap
        ' at Zoom 0 and Round 1 gives Int(774/53) = 14 columns and Int(538/48) = 11 rows.
        tWidth = Int((OwnBitmap.Width - 250) / (53 * (game.EditObj.Zoom + 1)))
        tHeight = Int((OwnBitmap.Height - tExtra) / (48 * (game.EditObj.Zoom + 1)))

        ' If fewer columns remain from the corner to the edge than fit on screen, the move is
        ' undone on non-looping maps; e.g. MapWidth 20 and corner 8 give 13 columns, fewer than
        ' 14, so the corner goes back. Rows are checked the same way on every map.
        newwidth = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX + 1
        newheight = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY + 1

        If tWidth > newwidth And game.Data.MapObj(game.EditObj.MapSelected).MapLoop = False Then
            Change = True
            game.CornerX = tx
        End If
        ' On looping maps the corner wraps: -1 becomes MapWidth and MapWidth+1 becomes 0.
        If game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True And 0 > game.CornerX Then
            game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth + game.CornerX + 1
        End If

        If game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True And game.CornerX > game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
            game.CornerX = game.CornerX - (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1)
        End If
        If tHeight > newheight Then
            Change = True
            game.CornerY = ty
        End If
        ' Change is decided by the net corner movement, so an undone or blocked move skips the
        ' repaint and returns an unflagged result.
        If game.CornerX = tx And game.CornerY = ty Then
            Change = False
        End If

        If Change = True Then
            ' The existing map image is shifted opposite to the corner's movement, chosen by the
            ' key, so a wrapped move shifts like a plain one.
            If nr = 39 Then SubPartList(SubpartNr(mapid)).ShiftLeft()
            If nr = 37 Then SubPartList(SubpartNr(mapid)).ShiftRight()
            If nr = 40 Then SubPartList(SubpartNr(mapid)).ShiftUp()
            If nr = 38 Then SubPartList(SubpartNr(mapid)).ShiftDown()
            PaintCurrentBitmap(mapid)
            tReturn.SetFlag(True)
            Return tReturn
        Else
            Return tReturn
        End If
    End Function

End Class
