' Draws compact unit-count markers for a combat result window and handles the window's keyboard,
' mouse and timer input. HandleKeyup turns Escape and Space into synthetic clicks that it passes
' to HandleMouseClick. HandleMouseClick hit-tests the subparts and then does one of several
' things: it switches attacker or defender tab pages, toggles views, opens popups, runs a combat
' round, or closes the battle through EndTheBattle. EndTheBattle resolves any pending action card
' and registers PopUpRefresh as the callback that redraws after a popup. handleTimer runs
' automatic rounds about once a second and steps explosion animations every 100 ms. The methods
' share bufferBitmap, animList, lasttime, lastAnimTime and the page indices, and most state
' changes end with dostuff(False) to rebuild the view.
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Image
Imports System.Drawing.SystemIcons
Imports System.Drawing.Imaging
Imports System.Drawing.Printing

Partial Public Class CombatResultWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Draws two quantities in their own colours, either as framed numbers side by side when
    ''' CombatNumbers is on, or as a small grid of blocks sized 50, 10 and 1.
    ''' </summary>
    Public Sub DrawBlockies(ByVal qty1 As Integer, ByVal qty2 As Integer, ByVal col1 As Color, ByVal col2 As Color, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer)
        Dim s As String
        Dim strsize As SizeF

        If Game.EditObj.CombatNumbers = True Then
            strsize = New SizeF

            ' The total width of the non-zero numbers is measured with BradatroFont11, although
            ' the text is drawn with the b variant.
            Dim barwidth As Integer = 0
            Dim sh As Integer
            If qty1 > 0 Then
                s = Trim(Str(qty1))
                strsize = g.MeasureString(s, Game.BradatroFont11)
                barwidth = barwidth + strsize.Width
            End If
            If qty2 > 0 Then
                s = Trim(Str(qty2))
                strsize = g.MeasureString(s, Game.BradatroFont11)
                barwidth = barwidth + strsize.Width
            End If

            ' Centres the numbers in a 20 px slot. A total width of 12 gives sh = 4. If the total
            ' is 20 or more, sh stays at its default of 0.
            If barwidth < 20 Then
                sh = (20 - barwidth) / 2
            End If
            x = x + sh
            Dim sh2 As Integer = 0
            If qty1 > 0 Then
                s = Trim(Str(qty1))
                strsize = g.MeasureString(s, Game.BradatroFont11)
                DrawMod.DrawTextColouredBradatro(g, s, Game.BradatroFont11b, x - 1, y - 1, col1, False)
                DrawMod.DrawRectangle(g, x - 1, y - 1, strsize.Width + 1, strsize.Height + 0, col1.R, col1.G, col1.B, col1.A, 1)
                ' Moves the second number past the first number's width plus a 2 px gap, so the
                ' two framed numbers do not overlap.
                sh2 = sh2 + 2 + strsize.Width
            End If
            If qty2 > 0 Then
                s = Trim(Str(qty2))
                strsize = g.MeasureString(s, Game.BradatroFont11)
                DrawMod.DrawTextColouredBradatro(g, s, Game.BradatroFont11b, x + sh2 - 1, y - 1, col2, False)
                DrawMod.DrawRectangle(g, x + sh2 - 1, y - 1, strsize.Width + 1, strsize.Height + 0, col2.R, col2.G, col2.B, col2.A, 1)
            End If

        Else
            Dim temParts(199) As Integer
            Dim temSides(199) As Integer
            Dim barcounter As Integer = -1
            ' Each side is capped at 100, so a side yields at most two 50-blocks. This keeps the
            ' number of pieces far below the 200 array slots.
            If qty1 >= 100 Then
                qty1 = 100
            End If
            If qty2 >= 100 Then
                qty2 = 100
            End If
            ' Greedy breakdown into pieces, where side 1 is qty1, side 2 is qty2 and side 3 is a
            ' shared piece. Fifties come first, then tens, then a split ten built from 5 of each
            ' side, then ones. For example, 57 and 8 give a 50 for side 1, a split ten (leaving 2
            ' and 3), two ones for side 1 and three ones for side 2.
            Do Until qty1 <= 0 And qty2 <= 0
                If qty1 >= 50 Then
                    barcounter = barcounter + 1
                    temParts(barcounter) = 50
                    temSides(barcounter) = 1
                    qty1 = qty1 - 50
                ElseIf qty2 >= 50 Then
                    barcounter = barcounter + 1
                    temParts(barcounter) = 50
                    temSides(barcounter) = 2
                    qty2 = qty2 - 50
                ElseIf qty1 >= 10 Then
                    barcounter = barcounter + 1
                    temParts(barcounter) = 10
                    temSides(barcounter) = 1
                    qty1 = qty1 - 10
                ElseIf qty2 >= 10 Then
                    barcounter = barcounter + 1
                    temParts(barcounter) = 10
                    temSides(barcounter) = 2
                    qty2 = qty2 - 10
                ElseIf qty1 >= 5 And qty2 >= 5 Then
                    barcounter = barcounter + 1
                    temParts(barcounter) = 10
                    temSides(barcounter) = 3
                    qty1 = qty1 - 5
                    qty2 = qty2 - 5
                ElseIf qty1 >= 1 Then
                    barcounter = barcounter + 1
                    temParts(barcounter) = 1
                    temSides(barcounter) = 1
                    qty1 = qty1 - 1
                ElseIf qty2 >= 1 Then
                    barcounter = barcounter + 1
                    temParts(barcounter) = 1
                    temSides(barcounter) = 2
                    qty2 = qty2 - 1
                End If
            Loop

            Dim line1row As Integer
            Dim line2row As Integer
            Dim linex As Integer
            Dim rowstart As Integer = 0
            Dim shadesize As Integer

            ' Layout state: line1row is the current row's y offset and linex the x offset within
            ' it. rowstart is where the next row begins. line2row is the x of the first unit
            ' block, and onegoing counts the unit blocks drawn.
            Dim onegoing As Integer = 0
            line1row = 0
            line2row = -1
            linex = 0
            ' Three passes draw every 50 first, then every 10, then every 1. Larger pieces
            ' therefore lead the grid whatever their order in the list.
            For lo As Integer = 0 To 2

                For i As Integer = 0 To barcounter
                    shadesize = temParts(i)
                    If (shadesize = 50 And lo = 0) Or (shadesize = 10 And lo = 1) Or (shadesize = 1 And lo = 2) Then
                        If shadesize = 50 Then
                            If temSides(i) = 1 Then
                                ' A 50-piece is a 5x4 block. It advances x by 6 and sets the next
                                ' row 5 px lower.
                                DrawMod.DrawBlock(g, x + linex, y + line1row, 5, 4, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If temSides(i) = 2 Then
                                DrawMod.DrawBlock(g, x + linex, y + line1row, 5, 4, col2.R, col2.G, col2.B, col2.A)
                            End If
                            linex = linex + 5 + 1
                            rowstart = line1row + 5
                        End If
                        If shadesize = 10 Then
                            If temSides(i) = 1 Then
                                DrawMod.DrawBlock(g, x + linex, y + line1row, 2, 4, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If temSides(i) = 2 Then
                                DrawMod.DrawBlock(g, x + linex, y + line1row, 2, 4, col2.R, col2.G, col2.B, col2.A)
                            End If
                            ' A split ten is drawn as two 1 px columns, one per side, so together
                            ' they keep the 2 px width of a normal ten.
                            If temSides(i) = 3 Then
                                DrawMod.DrawBlock(g, x + linex, y + line1row, 1, 4, col1.R, col1.G, col1.B, col1.A)
                                DrawMod.DrawBlock(g, x + linex + 1, y + line1row, 1, 4, col2.R, col2.G, col2.B, col2.A)
                            End If

                            linex = linex + 2 + 1
                            rowstart = line1row + 5
                        End If
                        If shadesize = 1 Then
                            ' The first unit block that follows larger blocks on the first row
                            ' moves to a new row below them. onegoing makes this happen only once.
                            If line1row = 0 And onegoing = 0 And linex > 0 Then
                                line1row = rowstart
                                linex = 0
                            End If
                            onegoing = onegoing + 1
                            If temSides(i) = 1 Then
                                DrawMod.DrawBlock(g, x + linex, y + line1row, 2, 2, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If temSides(i) = 2 Then
                                DrawMod.DrawBlock(g, x + linex, y + line1row, 2, 2, col2.R, col2.G, col2.B, col2.A)
                            End If
                            ' Records where the first unit block landed, so that later wrapped
                            ' rows of ones start at the same x.
                            If line2row = -1 Then
                                line2row = linex
                            End If
                            linex = linex + 2 + 1
                            rowstart = line1row + 2 + 0 + 1
                        End If

                        ' Rows wrap once x passes 15. For example, a 50 followed by four tens
                        ' reaches x = 6, 9, 12, 15 and then 18, which wraps. The next row starts
                        ' at rowstart, which is 5 px down after large blocks and 3 px down after
                        ' ones.
                        If linex > 15 Then
                            linex = 0
                            line1row = rowstart
                            If line2row <> -1 Then
                                linex = line2row
                            End If
                        End If
                    End If
                Next
            Next

        End If

    End Sub
    ''' <summary>
    ''' Returns the sprite ID for a subformation's symbol. att 0 uses the defender's regime and att
    ''' 1 the attacker's; any other value returns the type's default SymbolSprite2ID.
    ''' </summary>
    Public Function GetSfNrBitmap(ByVal sfnr As Integer, ByVal att As Integer) As Integer
        Dim stid As Integer
        stid = Game.Data.SFObj(sfnr).Type
        GetSfNrBitmap = Game.Data.SFTypeObj(stid).SymbolSprite2ID
        Dim regnr1 As Integer = -1
        If att = 0 Then
            regnr1 = Game.TempCombat.DefenderRegime
        End If
        If att = 1 Then
            regnr1 = Game.TempCombat.AttackerRegime
        End If
        ' The regime's ExtraGraphicUse takes priority; the people's ExtraGraphicUse is checked
        ' only when the regime has none. When several extra codes match, the last matching index
        ' wins.
        If regnr1 > -1 Then
            If Game.Data.RegimeObj(regnr1).ExtraGraphicUse > -1 Then
                For i As Integer = 0 To Game.Data.SFTypeObj(stid).ExtraCounter
                    If Game.Data.SFTypeObj(stid).ExtraCode(i) = Game.Data.RegimeObj(regnr1).ExtraGraphicUse Then
                        GetSfNrBitmap = Game.Data.SFTypeObj(stid).ExtraSymbolSprite2ID(i)
                    End If
                Next
            ElseIf Game.Data.PeopleObj(Game.Data.SFObj(sfnr).People).ExtraGraphicUse > -1 Then
                ' Only reached when a regime was found but its own ExtraGraphicUse is -1.
                For i As Integer = 0 To Game.Data.SFTypeObj(stid).ExtraCounter
                    If Game.Data.SFTypeObj(stid).ExtraCode(i) = Game.Data.PeopleObj(Game.Data.SFObj(sfnr).People).ExtraGraphicUse Then
                        GetSfNrBitmap = Game.Data.SFTypeObj(stid).ExtraSymbolSprite2ID(i)
                    End If
                Next

            End If
        End If

    End Function
    ''' <summary>
    ''' Handles key release. 27 (Escape) and 32 (Space) are turned into clicks on the window's own
    ''' buttons; any other key returns an empty result.
    ''' </summary>
    Public Overrides Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass

        Dim retvalue As New WindowReturnClass
        Dim ee As WindowReturnClass
        Try

            If nr = 27 Or nr = 32 Then 'esc
                If nr > 0 Then
                    ' Fires a click on the OK button one pixel inside its top-left corner. The +1
                    ' is needed because HandleMouseClick tests bounds with strict greater-than.
                    If okid > 0 Then
                        ForwardKey = False
                        ee = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
                        ee.SetFlag(True)
                        retvalue = ee
                    End If
                End If
                ' Once the battle has ended and ForwardKey is still False, the order targeting
                ' state is cleared and command 3,11 is added to whatever the OK click returned.
                If Game.TempCombat.BattleEnded > 0 Then
                    If ForwardKey = True Then
                        Exit Try
                    Else

                        Game.EditObj.TempCoordList.DeActivate()
                        Game.EditObj.CombatOneSentence = ""
                        Game.EditObj.OrderType = 0
                        Game.EditObj.TargetX = -1
                        Game.EditObj.TargetY = -1
                        Game.EditObj.OrderBombMode = 0
                        retvalue.AddCommand(3, 11)
                        retvalue.SetFlag(True)
                        HandleKeyup = retvalue
                        Exit Function
                    End If
                End If
                ' While the battle runs, Space advances one round through the round button and
                ' Escape starts autoplay through the play button.
                If nr = 32 And roundId > 0 Then
                    ForwardKey = False
                    ee = HandleMouseClick(SubPartX(SubpartNr(roundId)) + 1, SubPartY(SubpartNr(roundId)) + 1, 1)
                    ee.SetFlag(True)
                    HandleKeyup = ee
                    Exit Function
                End If

                If nr = 27 And playId > 0 Then
                    ForwardKey = False
                    ee = HandleMouseClick(SubPartX(SubpartNr(playId)) + 1, SubPartY(SubpartNr(playId)) + 1, 1)
                    ee.SetFlag(True)
                    HandleKeyup = ee
                    Exit Function
                End If


            End If
        Catch ex As Exception

        End Try
        ' Also reached when an exception is caught, so the result holds whatever had been built up
        ' before the failure.
        HandleKeyup = retvalue
    End Function

    ''' <summary>
    ''' Uses two passes over the subparts: the first handles tab and paging buttons, the second
    ''' handles named buttons. A click counts only when strictly inside a part's rectangle.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim nr As Integer
        Dim nr2 As Integer
        Dim tempbut As Integer
        Dim retvalue As New WindowReturnClass
        Dim ret2 As New WindowReturnClass

        If SubPartCounter > -1 Then
            For i As Integer = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        ' Going by the page variables they set, tabid(1, k) holds the attacker tab
                        ' IDs and tabid(0, k) the defender tab IDs. A hit selects that page and
                        ' redraws.
                        For k As Integer = 0 To maxAttPage
                            If tabid(1, k) = SubPartID(i) Then
                                attPage = k
                                SubPartFlag(i) = True
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            End If
                        Next
                        For k As Integer = 0 To maxDefPage
                            If tabid(0, k) = SubPartID(i) Then
                                defPage = k
                                SubPartFlag(i) = True
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            End If
                        Next
                        ' The page-up and page-down buttons move only within 0 to the max page. At
                        ' a limit the click falls through to the second pass.
                        If SubPartID(i) = tabup(0) Then
                            If defPage < maxDefPage Then
                                defPage = defPage + 1
                                SubPartFlag(i) = True
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            End If

                        End If
                        If SubPartID(i) = tabup(1) Then
                            If attPage < maxAttPage Then
                                attPage = attPage + 1
                                SubPartFlag(i) = True
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            End If

                        End If
                        If SubPartID(i) = tabdown(0) Then
                            If defPage > 0 Then
                                defPage = defPage - 1
                                SubPartFlag(i) = True
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            End If
                        End If
                        If SubPartID(i) = tabdown(1) Then
                            If attPage > 0 Then
                                attPage = attPage - 1
                                SubPartFlag(i) = True
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            End If
                        End If
                    End If
                End If
            Next
            For i As Integer = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        Select Case SubPartID(i)
                            ' Toggles between the textual and graphical combat view. The animation
                            ' list is reset so that explosions from the old layout are not drawn
                            ' on the new one.
                            Case typeid
                                If showdetail <= 0 Then
                                    showdetail = 1
                                    Game.EditObj.CombatTextual = True
                                Else
                                    showdetail = 0
                                    Game.EditObj.CombatTextual = False
                                End If
                                Game.EditObj.PopupValue = 7
                                animList = New SimpleList
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            Case detailid
                                Game.EditObj.PopupValue = 8
                                ' The buffer bitmap is released before returning command 5,14 for
                                ' the popup set by PopupValue.
                                bufferBitmap.Dispose()
                                bufferBitmap = Nothing
                                retvalue.AddCommand(5, 14)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            Case batRepButId
                                ' The battle report popup is given the attacker report and no
                                ' defender report.
                                Game.EditObj.HisAttBattleReport = Game.TempCombat.attBattleReport
                                Game.EditObj.HisDefBattleReportForHisWindow = Nothing
                                Game.EditObj.PopupValue = 37
                                bufferBitmap.Dispose()
                                bufferBitmap = Nothing
                                retvalue.AddCommand(5, 14)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function

                            Case playId
                                ' playBattle makes handleTimer run rounds on its own, once about
                                ' every second.
                                playBattle = True
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            Case roundId
                                Game.TempCombat.DoRound()
                                dostuff(False)
                                ' Resetting lasttime means autoplay waits a full second after a
                                ' manual round.
                                lasttime = Now()
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            Case zoom0id
                                useZoom = 0
                                ' The click is forwarded in part-local coordinates. crmSet is
                                ' cleared, presumably so dostuff rebuilds the zoomed view.
                                nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                crmSet = False
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            Case zoom1id
                                useZoom = 1
                                nr2 = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                crmSet = False
                                dostuff(False)
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            Case resolveId
                                tempbut = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                            Case okid
                                ' EndTheBattle runs first. If it returns a result, that result
                                ' replaces retvalue, including the 6,0 close command added below.
                                ' If it returns Nothing, which happens when no card popup or
                                ' reload is needed, the 6,0 close stands.
                                ret2 = EndTheBattle()


                                Game.EditObj.TempCoordList.DeActivate()
                                Game.EditObj.CombatOneSentence = ""
                                Game.EditObj.OrderType = 0
                                Game.EditObj.TargetX = -1
                                Game.EditObj.TargetY = -1
                                SoundMod.STopEventWave()
                                ' A null check is needed because EndTheBattle may already have
                                ' disposed the buffer and set it to Nothing.
                                If Not IsNothing(bufferBitmap) Then bufferBitmap.Dispose()
                                bufferBitmap = Nothing
                                retvalue.AddCommand(6, 0)
                                If Not IsNothing(ret2) Then
                                    retvalue = ret2
                                End If
                                Game.EditObj.se1_SelectAssetButton = -1
                                retvalue.SetFlag(True)
                                HandleMouseClick = retvalue
                                Exit Function
                        End Select
                    End If
                End If
            Next
            ' No button was hit, so the flag is False.
            retvalue.SetFlag(False)
            HandleMouseClick = retvalue
        Else
            retvalue.SetFlag(False)
            HandleMouseClick = retvalue
        End If

    End Function
    ''' <summary>
    ''' Ends the combat and then handles any pending action card in DoCardSlot. Area-select cards
    ''' open popup 1 and unit-select cards open popup 3. Any other card is played at once. Returns
    ''' Nothing when there is no card, or when the card neither loads a game nor adds a message.
    ''' </summary>
    Public Function EndTheBattle() As WindowReturnClass
        Game.TempCombat.EndBattle()
        If Game.EditObj.DoCardSlot > -1 Then


            If Game.Data.ActionCardObj(Game.EditObj.DoCardSlot).AreaSlot > -1 Then
                Game.ProcessingObj.PlayCardPreEvent(Game.EditObj.DoCardSlot)
                Game.EditObj.AreaSlot = Game.Data.ActionCardObj(Game.EditObj.DoCardSlot).AreaSlot
                Game.EditObj.AreaValue = Game.Data.ActionCardObj(Game.EditObj.DoCardSlot).AreaValue
                Game.EditObj.PopupValue = 1
                bufferBitmap.Dispose()
                bufferBitmap = Nothing
                Dim retvalue2 As New WindowReturnClass
                retvalue2.AddCommand(5, 10)
                ' PopUpRefresh is registered so the window clears the area selection and redraws
                ' when the popup closes.
                Game.EditObj.MyDelegate = New WindowsApplication1.EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                retvalue2.SetFlag(True)
                Return retvalue2
            ElseIf Game.Data.ActionCardObj(Game.EditObj.DoCardSlot).UnitSelect = True Then
                Game.ProcessingObj.PlayCardPreEvent(Game.EditObj.DoCardSlot)
                Game.EditObj.PopupValue = 3
                bufferBitmap.Dispose()
                bufferBitmap = Nothing
                Dim retvalue2 As New WindowReturnClass
                retvalue2.AddCommand(5, 10)
                Game.EditObj.MyDelegate = New WindowsApplication1.EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                retvalue2.SetFlag(True)
                Return retvalue2

            Else
                ' The message count is taken before playing the card, so that messages created by
                ' the card can be detected afterwards.
                Dim mc As Integer = Game.Data.RegimeObj(Game.Data.Turn).MessCounter
                Game.ProcessingObj.PlayCard(Game.EditObj.DoCardSlot)
                ' When playing the card queues a saved game to load, the load runs here. FormRef
                ' is saved and restored around the load, and command 3,4 is returned.
                If Len(Game.Data.LoadGame) > 0 Then
                    Game.FormRef.Cursor = Cursors.WaitCursor
                    Dim f As Form1 = Game.FormRef
                    Game.HandyFunctionsObj.LoadGameNow()
                    Game.FormRef = f
                    Game.FormRef.Cursor = Cursors.Default
                    bufferBitmap.Dispose()
                    bufferBitmap = Nothing
                    Dim retvalue2 As New WindowReturnClass
                    retvalue2.AddCommand(3, 4)
                    Return retvalue2
                End If
                Dim h As Integer = 0
                ' Playing the card can change what the current regime may produce. Production
                ' lines that can no longer be built, in locations the regime owns on the selected
                ' map, are cleared along with their progress. The number of cleared lines is
                ' counted for the message below.
                For i As Integer = 0 To Game.Data.LocCounter
                    If Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(Game.Data.LocObj(i).X, Game.Data.LocObj(i).Y).Regime = Game.Data.Turn Then
                        For k As Integer = 0 To 3
                            If Game.Data.LocObj(i).Production(k) > -1 Then
                                If Game.HandyFunctionsObj.CanProduceItem(i, Game.Data.Turn, Game.Data.LocObj(i).Production(k), -1, False, True).result = False Then
                                    h = h + 1
                                    Game.Data.LocObj(i).Production(k) = -1
                                    Game.Data.LocObj(i).ProdPointRemainder(k) = 0
                                    Game.Data.LocObj(i).ProdPercent(k) = 0

                                End If
                            End If
                        Next
                    End If
                Next
                If h > 0 Then
                    MsgBox(Str(h) & " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                End If

                ' When the card added messages, popup 0 opens at the newest one through
                ' FromMessage.
                If Game.Data.RegimeObj(Game.Data.Turn).MessCounter > mc Then
                    Game.EditObj.PopupValue = 0
                    bufferBitmap.Dispose()
                    bufferBitmap = Nothing
                    Game.EditObj.FromMessage = Game.Data.RegimeObj(Game.Data.Turn).MessCounter
                    Dim retvalue2 As New WindowReturnClass
                    retvalue2.AddCommand(5, 10)
                    Game.EditObj.MyDelegate = New WindowsApplication1.EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                    retvalue2.SetFlag(True)
                    Return retvalue2
                End If

            End If
        End If

    End Function
    ''' <summary>
    ''' Periodic tick, skipped entirely in combat simulation. It first runs automatic rounds and
    ''' otherwise advances explosion animations. The flag is True only when something changed.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim retvalue As New WindowReturnClass
        Dim i As Integer
        Dim k As Integer
        If Not Game.EditObj.CombatSim Then
            If Game.TempCombat.BattleEnded = 0 And (Game.EditObj.AutoCombat = True Or playBattle = True) Then
                Dim actualTime = Now()
                Dim timeDifference = actualTime.Subtract(lasttime)
                ' Elapsed time is computed as milliseconds plus seconds times 1000. Round 0 runs
                ' at once, without waiting for the delay.
                If timeDifference.Milliseconds + timeDifference.Seconds * 1000 > 1000 Or Game.TempCombat.CombatRound = 0 Then

                    Game.TempCombat.DoRound()
                    animList = New SimpleList
                    dostuff(False)
                    lasttime = Now()

                    retvalue.SetFlag(True)
                    Return retvalue
                End If

            End If
            'handle animations
            Dim actualTime2 = Now()
            Dim timeDifference2 = actualTime2.Subtract(lastAnimTime)
            ' Animation frames step every 100 ms. Weight serves as the frame counter, and -1 marks
            ' an entry parked at its end.
            If timeDifference2.Milliseconds + timeDifference2.Seconds * 1000 > 100 And animList.Counter > -1 Then
                ' The loop walks backwards so that Remove does not skip the entry after the one
                ' removed.
                For i = animList.Counter To 0 Step -1
                    If animList.Weight(i) <> -1 Then
                        ' Bomb explosions (Data5 = 1) advance 4 frames per tick and others advance
                        ' 3. For example, a weight of 31 becomes 34 or 35, and the next tick ends
                        ' it.
                        If animList.Weight(i) <= 31 Then
                            If animList.Data5(i) = 1 Then
                                animList.Weight(i) = animList.Weight(i) + 4
                            Else
                                animList.Weight(i) = animList.Weight(i) + 3
                            End If
                        ElseIf animList.Weight(i) >= 32 Then
                            k = Game.TempCombat.FindISlot(animList.Id(i))
                            ' Once finished, an explosion for an item killed this round is parked
                            ' at -1 and left in the list. Any other finished explosion is removed.
                            If Game.TempCombat.IList(k).IKilled = Game.TempCombat.CombatRound Then
                                animList.Weight(i) = -1
                            Else
                                animList.Remove(i)
                            End If
                        End If

                    End If
                Next
                If animList.Counter > -1 And Not IsNothing(bufferBitmap) Then
                    Dim g = Graphics.FromImage(OwnBitmap)
                    ' The buffered picture is restored over everything except the bottom 55 px.
                    ' This wipes the previous frames before the current ones are drawn.
                    DrawMod.DrawSimplePart2Fast(g, bufferBitmap, OwnBitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height - 55), New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height - 55))
                    For i = animList.Counter To 0 Step -1
                        k = animList.Weight(i)
                        If k > 0 Then
                            If animList.Data5(i) = 1 Then 'bomb explosion
                                Dim bitmap As Bitmap = BitmapStore.GetBitmap(Game.EXPLOSION, 1)
                                ' Frame k is read from a strip of 128x96 cells at x = 128*(k-1).
                                ' It is drawn at twice the Data3 by Data4 size, starting half a
                                ' width left of Data1 and half a height above Data2.
                                DrawMod.DrawSimplePart2(g, bitmap, New Rectangle(128 * (k - 1), 0, 128, 96), New Rectangle(animList.Data1(i) - CInt(animList.Data3(i) * 0.5), animList.Data2(i) - CInt(animList.Data4(i) * 0.5), animList.Data3(i) * 2, animList.Data4(i) * 2))
                            Else
                                Dim h As Single = 1.0F
                                If k < 23 Then
                                    ' Non-bomb explosions fade in by alpha. Up to k = 17 alpha is
                                    ' 0. At k = 20 it is 1 - 3/6 = 0.5. From k = 23 on it is 1.
                                    h = 1.0F - Min(1.0F, CSng((23 - k) / 6))
                                End If
                                Dim bitmap As Bitmap = BitmapStore.GetBitmap(Game.EXPLOSION, 1)
                                DrawMod.DrawSimplePart2ColouredNew(g, bitmap, New Rectangle(128 * (k - 1), 0, 128, 96), New Rectangle(animList.Data1(i) - CInt(animList.Data3(i) * 0.5), animList.Data2(i) - CInt(animList.Data4(i) * 0.5), animList.Data3(i) * 2, animList.Data4(i) * 2), 1.0F, 1.0F, 1.0F, h)
                            End If

                        End If
                    Next
                    g.Dispose()
                    g = Nothing
                End If
                lastAnimTime = Now()
                retvalue.SetFlag(True)
                Return retvalue

            End If
        End If
        retvalue.SetFlag(False)
        Return retvalue
    End Function
    ''' <summary>
    ''' Callback run after a popup closes: it clears the area selection fields set for action cards
    ''' and then redraws the window.
    ''' </summary>
    Public Sub PopUpRefresh()
        Game.EditObj.AreaSlot = -1
        Game.EditObj.AreaX = -1
        Game.EditObj.AreaY = -1
        Game.EditObj.AreaMap = -1
        Game.EditObj.AreaValue = -1

        dostuff(False)
    End Sub
End Class
