''' <summary>
''' The unit a card is played on (pop-up 3). The card in EditObj.DoCardSlot was set off by the unit
''' selected when the pop-up opened, and its pre-event marked the units it may be played on
''' (TempUnitSelectable). The player picks one of them in the list; PLAY makes it the selected unit
''' and plays the card by the unit that set it off (ProcessingObj.PlayCardByUnit), then shows the
''' newest message when the card wrote one (pop-up 0). CANCEL drops the card.
''' </summary>
Public Class UnitSelectWindowClass
    Inherits WindowClass

    Dim listId As Integer
    Dim playId As Integer
    Dim cancelId As Integer
    Dim ListObj As ListClass
    Dim Unr As Integer
    ''' <summary>
    ''' The picked unit, -1 for none.
    ''' </summary>
    Dim detailnr As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 720, 500, 8)
        Unr = game.EditObj.UnitSelected
        detailnr = -1
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i, sel As Integer

        RemoveAllSubParts()
        NewBackGroundAndClearAll(720, 500)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 720, 500)
        DrawTextColouredBradatro(g, "SELECT A UNIT", game.BradatroFont8b, 20, 14, Color.White)
        DrawScaled(g, game.CustomBitmapObj.DrawActionCard(game.EditObj.DoCardSlot), 420, 40, 267, 400, False)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).TempUnitSelectable Then
                ListObj.add(game.Data.UnitObj(i).Name, i)
                If i = detailnr Then sel = ListObj.ListCount
            End If
        Next i
        listId = AddSubPart(New ListSubPartClass(ListObj, 20, 360, sel, game, False, "Units", True, True, 0, False, 50, False, OwnBitmap, 20, 40), 20, 40, 360, 352)
        playId = AddSubPart(New TextButtonPartClass("PLAY", 160, "Play the card on the chosen unit.", OwnBitmap, 20, 440, detailnr = -1, False, 35, 13, game.BradatroFont4), 20, 440, 160, 35, 1)
        cancelId = AddSubPart(New TextButtonPartClass("CANCEL", 160, "Do not play the card.", OwnBitmap, 220, 440, False, False, 35, 13, game.BradatroFont4), 220, 440, 160, 35, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i, nr, mc As Integer

        For i = 0 To SubPartCounter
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
                        If detailnr = -1 Then Return wr
                        mc = game.Data.RegimeObj(game.Data.Turn).MessCounter
                        game.EditObj.UnitSelected = detailnr
                        game.ProcessingObj.PlayCardByUnit(Unr, game.EditObj.DoCardSlot)
                        game.EditObj.DoCardSlot = -1
                        If game.Data.RegimeObj(game.Data.Turn).MessCounter > mc Then
                            game.EditObj.PopupValue = 0
                            game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                            wr.AddCommand(5, 14)
                        Else
                            wr.AddCommand(6, 0)
                        End If
                    Case cancelId
                        game.EditObj.DoCardSlot = -1
                        wr.AddCommand(6, 0)
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
