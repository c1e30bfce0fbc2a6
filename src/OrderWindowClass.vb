''' <summary>
''' The order bar of the classic play screen (40 high, over the whole width above the bottom
''' panel). With no order given it offers the orders for the selected unit and hex; an order that
''' needs a map click sets EditObj.OrderType and OrderUnit for MapWindowClass, an order done in a
''' bottom panel swaps that panel in (remove 5, add the panel's code). While an order runs the bar
''' names it and offers Cancel; for an attack order it offers the attack on the selected hex, which
''' starts the battle timer the map runs the combat from. The last button switches the map slot
''' between the map and the big overview map (the side panels make way for it).
''' </summary>
Public Class OrderWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Index of the last button queued by AddBut. View sets it to -1 before queuing, so -1 means no
    ''' buttons and the count is ButCounter + 1.
    ''' </summary>
    Dim ButCounter As Integer
    ''' <summary>
    ''' ButId(k) holds the sub-part id View got from AddSubPart for queued button k, and ButCode(k)
    ''' holds its order code. HandleMouseClick matches a clicked sub-part's id against ButId to find
    ''' the code. Slots 0 to 20 give room for 21 buttons. View queues at most 15 (10 unit orders, 4
    ''' hex orders and the map button), or 3 while an order runs.
    ''' </summary>
    Dim ButId(20) As Integer
    Dim ButCode(20) As Integer

    ''' <summary>
    ''' Builds the bar at the full screen width and 40 high, and draws its buttons at once.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 40)
        View()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole bar, because the buttons offered depend on the current selection and
    ''' order.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' Queues a button for View: its label, tooltip and code.
    ''' </summary>
    Private Sub AddBut(ByRef names() As String, ByRef texts() As String, ByVal tName As String, ByVal tText As String, ByVal tCode As Integer)
        ' Increments first, so with ButCounter at -1 the first button lands in slot 0. Labels and
        ' tooltips go to View's local arrays, while codes go to the field that HandleMouseClick
        ' reads.
        ButCounter = ButCounter + 1
        names(ButCounter) = tName
        texts(ButCounter) = tText
        ButCode(ButCounter) = tCode
    End Sub

    ''' <summary>
    ''' True when the order unit may attack the selected hex with the current attack order.
    ''' </summary>
    Private Function CanAttackSelected() As Boolean
        Dim target As Coordinate
        ' No order unit or no selected hex means there is nothing to attack.
        If game.EditObj.OrderUnit < 0 Or game.SelectX < 0 Or game.SelectY < 0 Then Return False
        ' A hex with no enemy unit visible to the side in Turn is never offered as a target,
        ' whatever the order.
        If Not game.HandyFunctionsObj.VisibleEnemyUnitsInHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.Data.Turn, False, False, False) Then Return False
        target.x = game.SelectX
        target.y = game.SelectY
        target.map = game.EditObj.MapSelected
        target.onmap = True
        ' Each attack kind has its own check. Air recon (33) is judged by the same air strike test
        ' as 14, and any other order type gives False.
        If game.EditObj.OrderType = 2 Then Return game.HandyFunctionsObj.CanDoLandAttack(game.EditObj.OrderUnit, target)
        If game.EditObj.OrderType = 11 Then Return game.HandyFunctionsObj.CanDoArtAttack(game.EditObj.OrderUnit, target, False)
        If game.EditObj.OrderType = 14 Or game.EditObj.OrderType = 33 Then Return game.HandyFunctionsObj.CanDoAirStrike(game.EditObj.OrderUnit, target)
        Return False
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim names(20) As String
        Dim texts(20) As String
        Dim unr As Integer
        Dim loc As Integer
        Dim ownUnit As Boolean
        Dim ownHex As Boolean
        Dim i As Integer
        Dim x As Integer
        Dim bw As Integer
        Dim s As String

        ' Drops the previous buttons before redrawing, so the ids in ButId from the last call go
        ' stale and are refilled below.
        RemoveAllSubParts()
        NewBackGroundAndClearAll(game.ScreenWidth, 40)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, game.ScreenWidth, 40, 30, 30, 35, 255)
        drawLine(g, 0, 0, game.ScreenWidth, 0, 90, 90, 100, 255)
        ButCounter = -1
        ' x is the running left edge: it moves past the order text and then past each button.
        x = 10

        ' A running order hides the unit and hex orders, and the bar then offers only Attack (when
        ' allowed), Cancel and the map button.
        If game.EditObj.OrderType <> 0 Then
            s = "Order: "
            Select Case game.EditObj.OrderType
                Case 1
                    s = s & "move, click the destination hex."
                Case 2, 11, 14, 33
                    If game.EditObj.OrderType = 2 Then s = s & "attack"
                    If game.EditObj.OrderType = 11 Then s = s & "ranged attack"
                    If game.EditObj.OrderType = 14 Then s = s & "air strike"
                    If game.EditObj.OrderType = 33 Then s = s & "air recon"
                    s = s & ", click the target hex."
                    ' The target is checked against the current selection at each redraw, so
                    ' Attack appears only once a hex that passes CanAttackSelected is selected.
                    If CanAttackSelected() Then AddBut(names, texts, "Attack", "Attack the selected hex.", 98)
                Case 6
                    s = s & "production, click one of your locations."
                Case 9
                    s = s & "transfer, click the unit to transfer to."
                Case 18
                    s = s & "strategic transfer, click the destination hex."
                Case 45
                    s = s & "officers, click one of your HQs."
                Case Else
                    ' An order type without its own text shows its number.
                    s = s & Trim(Str(game.EditObj.OrderType))
            End Select
            DrawTextColouredBradatro(g, s, game.BradatroFont4, x, 12, Color.White)
            ' Buttons start 20 pixels after the measured width of the order text.
            x = x + CInt(g.MeasureString(s, game.BradatroFont4).Width) + 20
            AddBut(names, texts, "Cancel", "Stop giving this order.", 99)
        Else
            unr = game.EditObj.UnitSelected
            ownUnit = False
            ' The index is range-checked before UnitObj is read. The unit counts as own only for
            ' the side whose turn it is and only with PreDef at -1.
            If unr > -1 And unr <= game.Data.UnitCounter Then
                If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).PreDef = -1 Then ownUnit = True
            End If
            ownHex = False
            loc = -1
            ' With no hex selected, ownHex stays False and loc stays -1, so Production is never
            ' offered.
            If game.SelectX > -1 And game.SelectY > -1 Then
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then ownHex = True
                loc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
            End If
            ' Unit orders need Round above 0. In round 0 only hex orders show, and they show
            ' whoever owns the hex.
            If ownUnit And game.Data.Round > 0 Then
                AddBut(names, texts, "Move", "Move the selected unit.", 1)
                AddBut(names, texts, "Attack", "Attack a neighbouring hex.", 2)
                ' The Ranged and air buttons appear only for a unit whose range is above 0.
                If game.HandyFunctionsObj.GetMaxArtRange(unr, 0) > 0 Then AddBut(names, texts, "Ranged", "Bombard a hex in range.", 11)
                If game.HandyFunctionsObj.GetMaxAirRange(unr) > 0 Then
                    AddBut(names, texts, "Air Strike", "Strike a hex in air range.", 14)
                    AddBut(names, texts, "Air Recon", "Reconnoitre a hex in air range.", 33)
                End If
                AddBut(names, texts, "Transfer", "Transfer troops to another unit.", 9)
                AddBut(names, texts, "Strategic", "Move the unit far with the transport of its HQ.", 18)
                If game.Data.UnitObj(unr).IsHQ Then AddBut(names, texts, "Officers", "Appoint an officer from the pool.", 45)
                AddBut(names, texts, "Upgrade", "Change troops to their newer model.", 63)
                AddBut(names, texts, "Air Supply", "Fly supply to the selected unit.", 51)
            End If
            If ownHex Or game.Data.Round = 0 Then
                If loc > -1 Then
                    ' Production is offered only when the location's type can produce, that is
                    ' when MaxProd is above 0.
                    If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd > 0 Then AddBut(names, texts, "Production", "Set what the locations produce.", 6)
                End If
                AddBut(names, texts, "Build", "Build a location in the selected hex.", 48)
                AddBut(names, texts, "New Unit", "Raise a new unit in the selected hex.", 28)
                AddBut(names, texts, "New HQ", "Raise a new HQ in the selected hex.", 59)
            End If
        End If
        ' While the play screen is being built Form1 has no screen yet, and the map is shown.
        If Not IsNothing(game.FormRef.Screeny) AndAlso game.FormRef.Screeny.WindowPresent(GetType(BigMiniMapWindowClass)) Then
            ' Both map buttons share code 53, and HandleMouseClick checks again which map is
            ' shown.
            AddBut(names, texts, "Map", "Back to the map.", 53)
        Else
            AddBut(names, texts, "Big Map", "The whole map at a glance.", 53)
        End If
        ' The copy is taken before the buttons are added, so the background holds only the block,
        ' the line and the order text.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        If ButCounter > -1 Then
            ' Shares the room after x among the buttons, less 4 for the gap, kept between 40 and
            ' 100. Example: ScreenWidth 1024, x 10 and 10 buttons give Int(1004 / 10) - 4 = 96.
            ' With 3 buttons, Int(1004 / 3) - 4 = 330 is cut to 100.
            bw = Int((game.ScreenWidth - x - 10) / (ButCounter + 1)) - 4
            If bw > 100 Then bw = 100
            If bw < 40 Then bw = 40
            For i = 0 To ButCounter
                ' The button's sub-part id is kept in the same slot as its code.
                ButId(i) = AddSubPart(New TextButtonPartClass(names(i), bw, texts(i), OwnBitmap, x, 5, False, ButCode(i) = 98, 30, 13, game.BradatroFont4), x, 5, bw, 30, 1)
                x = x + bw + 4
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Stops the order being given, with the play screen's commands for the bottom panel (5, 20),
    ''' the map (12), this bar (44) and the side columns (18).
    ''' </summary>
    Private Sub CancelOrder(ByVal wr As WindowReturnClass)
        ' OrderTarget and TempCoordList are reset along with the type, so the next order starts
        ' with no target or coordinates left over from this one.
        game.EditObj.OrderType = 0
        game.EditObj.OrderTarget = -1
        game.EditObj.TempCoordList = New CoordList
        wr.AddCommand(1, 5)
        wr.AddCommand(2, 20)
        wr.AddCommand(4, 12)
        wr.AddCommand(4, 44)
        wr.AddCommand(4, 18)
    End Sub

    ''' <summary>
    ''' Escape cancels the order being given, as the Cancel button does.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim wr As New WindowReturnClass
        ' Escape with no order running returns wr unflagged.
        If nr = VK_ESCAPE And game.EditObj.OrderType <> 0 Then
            CancelOrder(wr)
            wr.SetFlag(True)
        End If
        Return wr
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim k As Integer
        Dim unr As Integer
        Dim code As Integer

        ' The hit test uses strict bounds, so a click on a button's edge pixel hits nothing.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                code = -1
                ' Maps the clicked sub-part back to its order code. A sub-part not queued by
                ' AddBut keeps -1, and the click returns wr unflagged.
                For k = 0 To ButCounter
                    If ButId(k) = SubPartID(i) Then code = ButCode(k)
                Next k
                If code = -1 Then Return wr
                ' Unit orders act on the selected unit, which View offers only when it is an own
                ' unit.
                unr = game.EditObj.UnitSelected
                wr.SetFlag(True)
                Select Case code
                    Case 99
                        CancelOrder(wr)
                        Return wr
                    Case 98
                        ' The map's timer starts the combat once BattleTimer has passed.
                        game.EditObj.TempUnitList = New UnitList
                        ' The attacker is the order unit, so CanAttackSelected and the battle use
                        ' the same unit, and the target is the selected hex.
                        game.EditObj.TempUnitList.add(game.EditObj.OrderUnit, -1, -1, -1)
                        game.EditObj.TargetX = game.SelectX
                        game.EditObj.TargetY = game.SelectY
                        game.EditObj.TargetMap = game.EditObj.MapSelected
                        game.EditObj.BattleAnimNr = 0
                        ' BattleAnimNr restarts at 0 and the timer is set 700 ms ahead.
                        game.EditObj.BattleTimer = DateTime.Now.AddMilliseconds(700)
                        game.EditObj.BattleTimerActive = True
                        wr.AddCommand(4, 12)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 1
                        game.EditObj.OrderType = 1
                        game.EditObj.OrderUnit = unr
                        ' The move prediction is computed from the unit's current hex before any
                        ' map click.
                        game.HandyFunctionsObj.MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
                        wr.AddCommand(4, 12)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 2, 11, 14, 33
                        ' All four attack kinds share this branch. The code becomes the order
                        ' type, so CanAttackSelected later picks the matching check.
                        game.EditObj.OrderType = code
                        game.EditObj.OrderUnit = unr
                        wr.AddCommand(4, 12)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 9
                        game.EditObj.OrderType = 9
                        game.EditObj.OrderUnit = unr
                        ' The order has no target yet, and bottom panel 30 is swapped in instead
                        ' of the map being redrawn.
                        game.EditObj.OrderTarget = -1
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 30)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 18
                        ' The unit goes by the transport of its HQ (its own when it has none).
                        game.EditObj.OrderType = 18
                        game.EditObj.OrderTarget = unr
                        game.EditObj.OrderUnit = game.Data.UnitObj(unr).HQ
                        If game.EditObj.OrderUnit = -1 Then game.EditObj.OrderUnit = unr
                        ' Clears any destination left from an earlier order.
                        game.EditObj.TargetX = -1
                        game.EditObj.TargetY = -1
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 35)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 45
                        game.EditObj.OrderType = 45
                        game.EditObj.OrderUnit = unr
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 61)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 63, 51
                        ' OrderType is left as it is, so no order runs in the bar, and the bottom
                        ' panel added has the same code as the button.
                        game.EditObj.OrderUnit = unr
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, code)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 6
                        game.EditObj.OrderType = 6
                        ' SelectX and SelectY are read without a check, since View adds this
                        ' button only when a hex was selected and holds a producing location.
                        game.EditObj.OrderLoc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 25)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 48, 28, 59
                        ' These orders work in a bottom panel whose code is the button code, with
                        ' no order running.
                        game.EditObj.OrderType = 0
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, code)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case 53
                        ' Panel 3 is removed either way. With the big map present, the map (12)
                        ' and side columns (18) come back; otherwise panel 2 is also removed and
                        ' the big map (53) is added.
                        wr.AddCommand(1, 3)
                        If game.FormRef.Screeny.WindowPresent(GetType(BigMiniMapWindowClass)) Then
                            wr.AddCommand(2, 12)
                            wr.AddCommand(2, 18)
                        Else
                            wr.AddCommand(1, 2)
                            wr.AddCommand(2, 53)
                        End If
                        wr.AddCommand(4, 44)
                        Return wr
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
