''' <summary>
''' The air supply panel of the classic play screen (1024 by 200 in the bottom slot, code 51): supply
''' flown to the order unit. HandyFunctionsObj.AirSupplyNeeded marks how far air supply reaches from
''' the unit's hex; the regime's HQs within that reach with air transport capacity and supply are
''' listed, and a chosen amount goes by air through ProcessingObj.DoTransfer (supply, theater 2),
''' which charges the HQ's air capacity.
''' </summary>
Public Class AirSupplyWindowClass
    Inherits WindowClass

    Dim listId As Integer
    Dim lessId As Integer
    Dim moreId As Integer
    Dim maxId As Integer
    Dim flyId As Integer
    Dim closeId As Integer
    Dim ListObj As ListClass
    Dim detailHQ As Integer
    Dim amount As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        detailHQ = -1
        ' This is the starting amount; View clamps it to the chosen HQ's maximum and to at least
        ' 1.
        amount = 10
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' The order unit counts only if it is a valid index, belongs to the regime whose turn it is
    ''' and stands on the map (X not negative); otherwise the result is -1.
    ''' </summary>
    Private Function TheUnit() As Integer
        Dim unr As Integer
        unr = game.EditObj.OrderUnit
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Or game.Data.UnitObj(unr).X < 0 Then Return -1
        Return unr
    End Function

    ''' <summary>
    ''' The most this HQ can fly: its supply, up to its air capacity.
    ''' </summary>
    Private Function MaxAmount(ByVal hq As Integer) As Integer
        ' Example: Supply 35 and AirCap 20 give 20. The outer Max keeps a negative supply or
        ' capacity from giving a negative amount.
        Return Math.Max(0, Math.Min(game.Data.UnitObj(hq).Supply, game.Data.UnitObj(hq).AirCap))
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim unr As Integer
        Dim map As Integer
        Dim reason As String

        RemoveAllSubParts()
        unr = TheUnit()
        ListObj = New ListClass
        sel = -1
        If unr > -1 Then
            map = game.Data.UnitObj(unr).Map
            ' The reach marked by this call is read back from EditObj.TempValue2(map) below, where
            ' a value under 9999 counts as in reach.
            game.HandyFunctionsObj.AirSupplyNeeded(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, map)
            For i = 0 To game.Data.UnitCounter
                ' Candidates are the regime's other HQs on the same map and on the board, with
                ' PreDef -1.
                If i <> unr And game.Data.UnitObj(i).IsHQ And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Map = map And game.Data.UnitObj(i).X > -1 Then
                    If game.Data.UnitObj(i).AirCap > 0 And game.Data.UnitObj(i).Supply > 0 Then
                        If game.EditObj.TempValue2(map).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) < 9999 Then
                            ' The item data is the unit number, so a list click yields the HQ
                            ' directly. The two columns show its supply and its air capacity.
                            ListObj.add(game.Data.UnitObj(i).Name, i, Trim(Str(game.Data.UnitObj(i).Supply)), Trim(Str(game.Data.UnitObj(i).AirCap)))
                            ' sel is the HQ's position in this list, not its unit number, since
                            ' the list skips units.
                            If i = detailHQ Then sel = ListObj.ListCount
                        End If
                    End If
                End If
            Next i
        End If
        ' A chosen HQ that is no longer listed, because it is out of reach or has run out of
        ' supply or air capacity, is dropped.
        If sel = -1 Then detailHQ = -1
        If detailHQ > -1 Then
            ' The cap to the HQ's maximum comes first, then the floor of 1. For example, amount 30
            ' with an HQ maximum of 20 gives 20, and -10 from 5 gives -5, which is raised to 1.
            If amount > MaxAmount(detailHQ) Then amount = MaxAmount(detailHQ)
        End If
        If amount < 1 Then amount = 1

        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        DrawTextColouredBradatro(g, "Air Supply", game.BradatroFont3, 20, 10, Color.White, True)
        reason = ""
        If unr = -1 Then
            reason = "Select one of your units."
        Else
            DrawTextColouredBradatro(g, "To " & game.Data.UnitObj(unr).Name & " (supply " & Trim(Str(game.Data.UnitObj(unr).Supply)) & ")", game.BradatroFont4, 20, 38, Color.LightGray)
            If ListObj.ListCount = -1 Then reason = "No HQ with supply and air transport is in reach."
        End If
        DrawTextColouredBradatro(g, "HQs in reach (supply, air capacity)", game.BradatroFont4, 20, 60, Color.LightGray)
        If detailHQ > -1 Then
            DrawTextColouredBradatro(g, "Fly " & Trim(Str(amount)) & " supply from " & game.Data.UnitObj(detailHQ).Name, game.BradatroFont4, 440, 44, Color.White)
        End If
        If reason.Length > 0 Then DrawTextColouredBradatro(g, reason, game.BradatroFont4, 440, 150, Color.Orange)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ' sel is handed to the list as its selected row.
        listId = AddSubPart(New ListSubPartClass(ListObj, 6, 400, sel, game, False, "", True, True, 0, True, 60, False, OwnBitmap, 20, 80), 20, 80, 400, 112)
        lessId = AddSubPart(New TextButtonPartClass("-10", 60, "", OwnBitmap, 440, 70, detailHQ = -1, False, 28, 13, game.BradatroFont4), 440, 70, 60, 28, 1)
        moreId = AddSubPart(New TextButtonPartClass("+10", 60, "", OwnBitmap, 510, 70, detailHQ = -1, False, 28, 13, game.BradatroFont4), 510, 70, 60, 28, 1)
        maxId = AddSubPart(New TextButtonPartClass("Max", 60, "", OwnBitmap, 580, 70, detailHQ = -1, False, 28, 13, game.BradatroFont4), 580, 70, 60, 28, 1)
        ' Fly Supply needs both a chosen HQ and a valid unit.
        flyId = AddSubPart(New TextButtonPartClass("Fly Supply", 180, "", OwnBitmap, 820, 60, detailHQ = -1 Or unr = -1, False, 30, 13, game.BradatroFont4), 820, 60, 180, 30, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim unr As Integer

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case listId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailHQ = nr
                            View()
                        End If
                        Return wr
                    Case lessId
                        ' The amount may go below 1 or above the maximum here; View clamps it
                        ' back.
                        amount = amount - 10
                        View()
                        Return wr
                    Case moreId
                        amount = amount + 10
                        View()
                        Return wr
                    Case maxId
                        If detailHQ > -1 Then amount = MaxAmount(detailHQ)
                        View()
                        Return wr
                    Case flyId
                        ' The unit is fetched again rather than kept from the last View.
                        unr = TheUnit()
                        If unr = -1 Or detailHQ = -1 Then Return wr
                        ' A stale amount above what the HQ can now fly is refused instead of being
                        ' cut down.
                        If amount > MaxAmount(detailHQ) Then Return wr
                        game.ProcessingObj.DoTransfer(detailHQ, unr, 2, -2, amount)
                        ' Redraws from the changed unit data; if the HQ no longer qualifies, it
                        ' leaves the list and View clears the selection.
                        View()
                        wr.AddCommand(4, 18)
                        wr.AddCommand(4, 12)
                        Return wr
                    Case closeId
                        ' Closing ends the order, and the three commands go back to the caller in
                        ' this order.
                        game.EditObj.OrderType = 0
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 44)
                        Return wr
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
