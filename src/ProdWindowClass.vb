''' <summary>
''' The production panel of the classic play screen (1024 by 200 in the bottom slot, code 25): the
''' regime's producing locations, the four production slots of the chosen one with their share of
''' its production points, and the item types it can produce there. An item is set into the chosen
''' slot (it gets the share the other slots leave), a slot's share moves in steps of 10, a slot can
''' be cleared. Info shows the troop type of an item on the troop type screen; the three choices are
''' kept in EditObj.TempProdList1-3 with CameFrom 25, so PlayScreenClass rebuilds this panel with
''' them on return. Overview swaps the production overview (ProdFlapWindowClass) in for the map.
''' </summary>
Public Class ProdWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' SubPart ids that AddSubPart returns. Each View renews them, and HandleMouseClick matches
    ''' SubPartID against them.
    ''' </summary>
    Dim locListId As Integer
    Dim slotListId As Integer
    Dim itemListId As Integer
    Dim setId As Integer
    Dim clearId As Integer
    Dim plusId As Integer
    Dim minId As Integer
    Dim infoId As Integer
    Dim flapId As Integer
    Dim closeId As Integer
    ''' <summary>
    ''' The three lists are rebuilt in every View. Their row data are a LocObj index, a slot number
    ''' 0 to 3 and an ItemTypeObj index, and the handlers use the values Click returns as such.
    ''' </summary>
    Dim LocListObj As ListClass
    Dim SlotListObj As ListClass
    Dim ItemListObj As ListClass
    ''' <summary>
    ''' The chosen location (LocObj index), slot (0-3) and item type, -1 for none.
    ''' </summary>
    Dim detailLoc As Integer
    Dim detailSlot As Integer
    Dim detailItem As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tList1 As Integer, ByVal tList2 As Integer, ByVal tList3 As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        Dim loc As Integer
        detailLoc = tList1
        detailSlot = tList2
        detailItem = tList3
        ' Without a given location, the constructor starts from OrderLoc. It then prefers the
        ' location on the selected hex of MapSelected; a hex without a location (-1) keeps
        ' OrderLoc.
        If detailLoc = -1 Then
            detailLoc = game.EditObj.OrderLoc
            If game.SelectX > -1 And game.SelectY > -1 Then
                loc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                If loc > -1 Then detailLoc = loc
            End If
        End If
        ' A missing slot becomes slot 0, so Set, Clear and the share buttons always index a slot.
        If detailSlot = -1 Then detailSlot = 0
        View()
    End Sub

    ''' <summary>
    ''' The map picks the location (OrderType 6 sets OrderLoc) before it asks for this refresh.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        ' An OrderLoc outside 0 to LocCounter is ignored and the previous choice stays. View still
        ' drops that choice if it is not an own producer.
        If game.EditObj.OrderLoc > -1 And game.EditObj.OrderLoc <= game.Data.LocCounter Then detailLoc = game.EditObj.OrderLoc
        View()
    End Sub

    ''' <summary>
    ''' True for a location of the regime whose turn it is that can produce.
    ''' </summary>
    Private Function IsOwnProducer(ByVal loc As Integer) As Boolean
        ' The bounds are checked first so that the array reads below never get -1 or an index past
        ' LocCounter.
        If loc < 0 Or loc > game.Data.LocCounter Then Return False
        If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd < 1 Then Return False
        If game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime <> game.Data.Turn Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Sums the shares of filled slots only. Slots with 40, 30, empty and 20 give 90, which leaves
    ''' 10 for an item set into the empty slot.
    ''' </summary>
    Private Function TotalPercent(ByVal loc As Integer) As Integer
        Dim i As Integer
        Dim tot As Integer
        For i = 0 To 3
            If game.Data.LocObj(loc).Production(i) > -1 Then tot = tot + game.Data.LocObj(loc).ProdPercent(i)
        Next i
        Return tot
    End Function

    ''' <summary>
    ''' Rebuilds the panel from detailLoc, detailSlot, detailItem and the location's slots. The
    ''' handlers call it after any of these change.
    ''' </summary>
    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim s As String
        Dim it As Integer

        RemoveAllSubParts()
        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        ' A location now held by another regime, or a stale OrderLoc, is dropped here. From then
        ' on, detailLoc above -1 can safely index LocObj.
        If Not IsOwnProducer(detailLoc) Then detailLoc = -1
        s = "Production"
        If detailLoc > -1 Then s = s & ": " & game.Data.LocObj(detailLoc).Name & " (" & game.HandyFunctionsObj.GetHexName(game.Data.LocObj(detailLoc).X, game.Data.LocObj(detailLoc).Y, game.Data.LocObj(detailLoc).Map) & ")"
        DrawTextColouredBradatro(g, s, game.BradatroFont3, 20, 10, Color.White, True)

        LocListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.LocCounter
            If IsOwnProducer(i) Then
                LocListObj.add(game.Data.LocObj(i).Name, i, game.Data.LocTypeObj(game.Data.LocObj(i).Type).Name)
                ' sel takes ListCount right after the add, which marks the row just added.
                If i = detailLoc Then sel = LocListObj.ListCount
            End If
        Next i

        SlotListObj = New ListClass
        ItemListObj = New ListClass
        ' Without a location, the slot and item lists stay empty.
        If detailLoc > -1 Then
            For i = 0 To 3
                ' Every slot gets a row even when empty. The slot rows are therefore 0 to 3 in
                ' order, and a slot click always yields a valid slot.
                it = game.Data.LocObj(detailLoc).Production(i)
                If it > -1 Then
                    SlotListObj.add(Trim(Str(i + 1)) & ". " & game.Data.ItemTypeObj(it).Name, i, Trim(Str(game.Data.LocObj(detailLoc).ProdPercent(i))) & "%", Trim(Str(Int(game.HandyFunctionsObj.GetEstimatedProduction(i, detailLoc)))))
                Else
                    SlotListObj.add(Trim(Str(i + 1)) & ". empty", i, "", "")
                End If
            Next i
            For i = 0 To game.Data.ItemTypeCounter
                ' Only the result flag of CanProduceItem is used. Item types that fail it get no
                ' row, so the item list can be shorter than ItemTypeCounter + 1.
                If game.HandyFunctionsObj.CanProduceItem(detailLoc, game.Data.Turn, i, -1, False, True).result Then
                    ' The third column, headed cost, is the item type's ProdWeight.
                    ItemListObj.add(game.Data.ItemTypeObj(i).Name, i, Trim(Str(game.Data.ItemTypeObj(i).ProdWeight)))
                End If
            Next i
        End If
        DrawTextColouredBradatro(g, "Locations", game.BradatroFont4, 20, 36, Color.LightGray)
        DrawTextColouredBradatro(g, "Slots (share, items this turn)", game.BradatroFont4, 280, 36, Color.LightGray)
        DrawTextColouredBradatro(g, "Can produce (cost)", game.BradatroFont4, 540, 36, Color.LightGray)
        ' The clone is taken before the lists and buttons are added, so BackBitmap holds only the
        ' frame and headings.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        locListId = AddSubPart(New ListSubPartClass(LocListObj, 7, 250, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 20, 56), 20, 56, 250, 128)
        ' detailSlot works directly as the selected row because the slot rows are added 0 to 3 in
        ' order.
        slotListId = AddSubPart(New ListSubPartClass(SlotListObj, 7, 250, detailSlot, game, False, "", True, True, 0, True, 45, False, OwnBitmap, 280, 56), 280, 56, 250, 128)
        ' The item selection is looked up by row data because item rows skip types. If detailItem
        ' is not producible here, nothing is selected, but detailItem keeps its value.
        sel = -1
        For i = 0 To ItemListObj.ListCount
            If ItemListObj.ListData(i) = detailItem Then sel = i
        Next i
        itemListId = AddSubPart(New ListSubPartClass(ItemListObj, 7, 250, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 540, 56), 540, 56, 250, 128)

        ' The seventh argument of each button repeats the condition on which its handler returns
        ' without acting. Set needs a location and an item, Info needs an item, and Overview and
        ' Close need neither.
        setId = AddSubPart(New TextButtonPartClass("Set Item", 90, "Produce the chosen item in the chosen slot.", OwnBitmap, 805, 50, detailLoc = -1 Or detailItem = -1, False, 28, 13, game.BradatroFont4), 805, 50, 90, 28, 1)
        clearId = AddSubPart(New TextButtonPartClass("Clear Slot", 90, "Stop producing in the chosen slot.", OwnBitmap, 905, 50, detailLoc = -1, False, 28, 13, game.BradatroFont4), 905, 50, 90, 28, 1)
        plusId = AddSubPart(New TextButtonPartClass("+10%", 90, "A larger share of the production points for the chosen slot.", OwnBitmap, 805, 84, detailLoc = -1, False, 28, 13, game.BradatroFont4), 805, 84, 90, 28, 1)
        minId = AddSubPart(New TextButtonPartClass("-10%", 90, "A smaller share of the production points for the chosen slot.", OwnBitmap, 905, 84, detailLoc = -1, False, 28, 13, game.BradatroFont4), 905, 84, 90, 28, 1)
        infoId = AddSubPart(New TextButtonPartClass("Info", 90, "The troop type the chosen item raises.", OwnBitmap, 805, 118, detailItem = -1, False, 28, 13, game.BradatroFont4), 805, 118, 90, 28, 1)
        flapId = AddSubPart(New TextButtonPartClass("Overview", 90, "The production of all your locations.", OwnBitmap, 905, 118, False, False, 28, 13, game.BradatroFont4), 905, 118, 90, 28, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 190, "", OwnBitmap, 805, 152, False, False, 28, 13, game.BradatroFont4), 805, 152, 190, 28, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim tot As Integer

        For i = 0 To SubPartCounter
            ' The comparisons are strict, so border pixels miss. The first subpart that contains
            ' the point handles the click.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case locListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailLoc = nr
                            game.EditObj.OrderLoc = nr
                            game.SelectX = game.Data.LocObj(nr).X
                            game.SelectY = game.Data.LocObj(nr).Y
                            ' The Set handler does not test CanProduceItem. Clearing the item
                            ' keeps a type chosen for the old location from being set into the new
                            ' one. detailSlot is kept.
                            detailItem = -1
                            View()
                            wr.AddCommand(4, 12)
                            wr.AddCommand(4, 18)
                        End If
                        Return wr
                    Case slotListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ' Only detailSlot changes here; the slot list is not rebuilt.
                        If nr > -1 Then detailSlot = nr
                        Return wr
                    Case itemListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailItem = nr
                            ' View rebuilds Set and Info, whose seventh argument depends on
                            ' detailItem.
                            View()
                        End If
                        Return wr
                    Case setId
                        If detailLoc = -1 Or detailItem = -1 Then Return wr
                        ' This check comes before Production is written, so TotalPercent leaves
                        ' out the target slot. An empty slot gets what the filled slots leave:
                        ' with 40 + 30 + 20 taken, it gets 10. Replacing the item of a filled slot
                        ' keeps that slot's share.
                        If game.Data.LocObj(detailLoc).Production(detailSlot) = -1 Then
                            game.Data.LocObj(detailLoc).ProdPercent(detailSlot) = 100 - TotalPercent(detailLoc)
                        End If
                        game.Data.LocObj(detailLoc).Production(detailSlot) = detailItem
                        game.Data.LocObj(detailLoc).ProdPointRemainder(detailSlot) = 0
                        game.ProcessingObj.LocationProductionPrognosis()
                        View()
                        wr.AddCommand(4, 66)
                        Return wr
                    Case clearId
                        If detailLoc = -1 Then Return wr
                        ' A cleared slot drops to share 0, and TotalPercent no longer counts it,
                        ' so a later Set can give its share to the new item.
                        game.Data.LocObj(detailLoc).Production(detailSlot) = -1
                        game.Data.LocObj(detailLoc).ProdPercent(detailSlot) = 0
                        game.Data.LocObj(detailLoc).ProdPointRemainder(detailSlot) = 0
                        game.ProcessingObj.LocationProductionPrognosis()
                        View()
                        wr.AddCommand(4, 66)
                        Return wr
                    ' Plus adds at most what the filled slots leave: a total of 95 gives +5, and
                    ' 100 gives 0. Minus takes at most the slot's own share, so a 4% slot drops to
                    ' 0. An empty slot is left unchanged.
                    Case plusId, minId
                        If detailLoc = -1 Then Return wr
                        If game.Data.LocObj(detailLoc).Production(detailSlot) = -1 Then Return wr
                        tot = TotalPercent(detailLoc)
                        If SubPartID(i) = plusId Then
                            nr = Math.Min(10, 100 - tot)
                        Else
                            nr = -Math.Min(10, game.Data.LocObj(detailLoc).ProdPercent(detailSlot))
                        End If
                        game.Data.LocObj(detailLoc).ProdPercent(detailSlot) += nr
                        game.ProcessingObj.LocationProductionPrognosis()
                        View()
                        wr.AddCommand(4, 66)
                        Return wr
                    Case infoId
                        If detailItem = -1 Then Return wr
                        ' A negative IsSFType shows a message and stays on this panel.
                        If game.Data.ItemTypeObj(detailItem).IsSFType < 0 Then
                            MsgBox(game.Data.ItemTypeObj(detailItem).Name & " raises no troops.", MsgBoxStyle.OkOnly)
                            Return wr
                        End If
                        game.EditObj.TempSFType = game.Data.ItemTypeObj(detailItem).IsSFType
                        game.EditObj.TempProdList1 = detailLoc
                        game.EditObj.TempProdList2 = detailSlot
                        game.EditObj.TempProdList3 = detailItem
                        game.EditObj.CameFrom = 25
                        ' OrderX and OrderY are set only when a location is chosen; otherwise they
                        ' keep their earlier values.
                        If detailLoc > -1 Then
                            game.EditObj.OrderX = game.Data.LocObj(detailLoc).X
                            game.EditObj.OrderY = game.Data.LocObj(detailLoc).Y
                        End If
                        game.EditObj.OrderType = 0
                        wr.AddCommand(3, 8)
                        Return wr
                    Case flapId
                        ' ProdFlap is set before the commands. The Close of the overview clears
                        ' it, and this panel's Close tests it.
                        game.EditObj.ProdFlap = True
                        wr.AddCommand(1, 3)
                        wr.AddCommand(1, 2)
                        wr.AddCommand(2, 52)
                        wr.AddCommand(1, 66)
                        wr.AddCommand(2, 66)
                        Return wr
                    Case closeId
                        ' When the overview is open, Close first sends the commands the overview's
                        ' own Close sends, apart from its refresh of 25. The last four commands
                        ' are sent on every Close.
                        game.EditObj.OrderType = 0
                        If game.EditObj.ProdFlap Then
                            game.EditObj.ProdFlap = False
                            wr.AddCommand(1, 3)
                            wr.AddCommand(2, 12)
                            wr.AddCommand(2, 18)
                            wr.AddCommand(1, 66)
                            wr.AddCommand(2, 66)
                        End If
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 44)
                        wr.AddCommand(4, 12)
                        Return wr
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
