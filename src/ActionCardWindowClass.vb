''' <summary>
''' The regime's action cards in hand (pop-up 14). PLAY plays the card chosen in the list when the
''' regime has its political points: a card with an area slot runs its pre-event and asks for its
''' hex in order 23 (pop-up 1, MapSelectWindowClass, which comes back here); any other card is
''' played at once (ProcessingObj.PlayCard). CLOSE ends the order.
''' </summary>
Public Class ActionCardWindowClass
    Inherits WindowClass

    Dim listId As Integer
    Dim playId As Integer
    Dim closeId As Integer
    Dim ListObj As ListClass
    ''' <summary>
    ''' The chosen hand slot, -1 for none.
    ''' </summary>
    Dim detailnr As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 720, 500, 8)
        ' No card is chosen on open, so no picture is drawn and PLAY starts disabled.
        detailnr = -1
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim canPlay As Boolean

        RemoveAllSubParts()
        ' The hand may have shrunk since the slot was chosen; a slot past ActionCardCounter is
        ' dropped before it indexes ActionCard.
        If detailnr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then detailnr = -1
        NewBackGroundAndClearAll(720, 500)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 720, 500)
        DrawTextColouredBradatro(g, "ACTION CARDS (" & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)) & " PP)", game.BradatroFont8b, 20, 14, Color.White)
        canPlay = False
        If detailnr > -1 Then
            DrawScaled(g, game.CustomBitmapObj.DrawActionCard(game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)), 420, 40, 267, 400, False)
            ' A hand slot holds an index into ActionCardObj. PLAY is enabled only if the card's
            ' cost fits; for example, a cost of 30 with 25 PP disables it.
            canPlay = game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)).PPCost <= game.Data.RegimeObj(game.Data.Turn).ResPts
        End If
        ' The copy is taken after the frame, title and card picture are drawn but before any sub
        ' part is added.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ListObj = New ListClass
        For i = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            ' The item data is the hand slot i, so a list click returns a slot that goes straight
            ' into detailnr. The value column reads like "30PP".
            ListObj.add(game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).Title, i, Trim(Str(game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).PPCost)) & "PP")
        Next i
        listId = AddSubPart(New ListSubPartClass(ListObj, 20, 360, detailnr, game, False, "Cards in hand", True, True, 0, True, 50, False, OwnBitmap, 20, 40), 20, 40, 360, 352)
        playId = AddSubPart(New TextButtonPartClass("PLAY", 160, "Play the chosen card.", OwnBitmap, 20, 440, Not canPlay, False, 35, 13, game.BradatroFont4), 20, 440, 160, 35, 1)
        closeId = AddSubPart(New TextButtonPartClass("CLOSE", 160, "Click to return.", OwnBitmap, 220, 440, False, False, 35, 13, game.BradatroFont4), 220, 440, 160, 35, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i, nr, card As Integer

        For i = 0 To SubPartCounter
            ' The comparisons are strict, so a click exactly on a part's edge hits nothing.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case listId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailnr = nr
                            View()
                        End If
                    Case playId
                        ' The choice and the cost are checked again here rather than relying on
                        ' the disabled button.
                        If detailnr = -1 Then Return wr
                        card = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)
                        If game.Data.ActionCardObj(card).PPCost > game.Data.RegimeObj(game.Data.Turn).ResPts Then Return wr
                        If game.Data.ActionCardObj(card).AreaSlot > -1 Then
                            ' The pre-event runs now, before the hex is chosen. The hand slot goes
                            ' to EditObj so the play can be finished once the map selection comes
                            ' back.
                            game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, detailnr)
                            game.EditObj.OrderType = 23
                            game.EditObj.DoCardSlot = detailnr
                            game.EditObj.HandCard = -1
                            game.EditObj.AreaSlot = game.Data.ActionCardObj(card).AreaSlot
                            game.EditObj.AreaValue = game.Data.ActionCardObj(card).AreaValue
                            game.EditObj.PopupValue = 1
                            wr.AddCommand(5, 10)
                            Return wr
                        End If
                        game.ProcessingObj.PlayCard(game.Data.Turn, detailnr)
                        ' The choice is cleared after a direct play, so the redrawn window shows
                        ' no card and PLAY stays disabled until another card is chosen.
                        detailnr = -1
                        View()
                    Case closeId
                        ' Closing clears both the order and the card slot, so no card play is left
                        ' pending.
                        game.EditObj.OrderType = 0
                        game.EditObj.DoCardSlot = -1
                        wr.AddCommand(6, 0)
                End Select
                ' Only the first part under the cursor handles the click.
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
