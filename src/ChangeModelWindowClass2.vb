''' <summary>
''' The upgrade panel of the classic play screen (1024 by 200 in the bottom slot, code 63): the troops
''' of the order unit whose type has a newer model (UpgradeToo). A chosen quantity is changed to the
''' newer model through ProcessingObj.DoUpgrade; the supply it costs (CanUpgradeCost) is taken from
''' the unit's HQ.
''' </summary>
Public Class ChangeModelWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' The ids are given anew on every View, because RemoveAllSubParts drops the old sub parts, and
    ''' HandleMouseClick matches clicks against them.
    ''' </summary>
    Dim listId As Integer
    Dim lessId As Integer
    Dim moreId As Integer
    Dim allId As Integer
    Dim upgradeId As Integer
    Dim closeId As Integer
    Dim ListObj As ListClass
    ''' <summary>
    ''' SF number of the selected row, or -1 for none. It survives redraws so a refresh keeps the
    ''' selection, and View clears it when that SF no longer qualifies.
    ''' </summary>
    Dim detailSF As Integer
    ''' <summary>
    ''' How many troops to upgrade. View keeps it between 1 and the selected SF's Qty.
    ''' </summary>
    Dim qty As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        ' These are set before View because View reads both of them.
        detailSF = -1
        qty = 1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' Returns the order unit only if its index is in range and it belongs to the regime whose turn
    ''' it is. Otherwise it returns -1, and View shows "Select one of your units."
    ''' </summary>
    Private Function TheUnit() As Integer
        Dim unr As Integer
        unr = game.EditObj.OrderUnit
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return -1
        Return unr
    End Function

    ''' <summary>
    ''' The HQ that pays: the unit's HQ, or the unit itself when it is an HQ without one.
    ''' </summary>
    Private Function Payer(ByVal unr As Integer) As Integer
        ' A unit with an HQ is paid for by that HQ, even when the unit is an HQ itself. A result
        ' of -1 blocks the upgrade only when it costs supply.
        If game.Data.UnitObj(unr).HQ > -1 Then Return game.Data.UnitObj(unr).HQ
        If game.Data.UnitObj(unr).IsHQ Then Return unr
        Return -1
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim unr As Integer
        Dim sfnr As Integer
        Dim cost As Integer
        Dim hq As Integer
        Dim reason As String

        ' Everything is rebuilt from current game data, so a finished upgrade or a change of order
        ' unit shows up on the next call.
        RemoveAllSubParts()
        unr = TheUnit()
        ListObj = New ListClass
        sel = -1
        If unr > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                If game.HandyFunctionsObj.CanUpgrade(sfnr, unr, False) Then
                    ListObj.add(game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name, sfnr, Trim(Str(game.Data.SFObj(sfnr).Qty)))
                    If sfnr = detailSF Then sel = ListObj.ListCount
                End If
            Next i
        End If
        ' The selection is dropped when the chosen SF is no longer listed, for example after it
        ' was upgraded away or the unit changed.
        If sel = -1 Then detailSF = -1
        If detailSF > -1 Then
            ' Clamps the quantity. For example, qty 7 against a Qty of 5 becomes 5, and a qty of 0
            ' from "-" becomes 1 below.
            If qty > game.Data.SFObj(detailSF).Qty Then qty = game.Data.SFObj(detailSF).Qty
        End If
        If qty < 1 Then qty = 1

        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        DrawTextColouredBradatro(g, "Upgrade Troops", game.BradatroFont3, 20, 10, Color.White, True)
        reason = ""
        If unr = -1 Then
            reason = "Select one of your units."
        Else
            DrawTextColouredBradatro(g, game.Data.UnitObj(unr).Name, game.BradatroFont4, 20, 38, Color.LightGray)
            If ListObj.ListCount = -1 Then reason = "None of its troops has a newer model."
        End If
        If detailSF > -1 Then
            cost = game.HandyFunctionsObj.CanUpgradeCost(detailSF, unr, qty)
            hq = Payer(unr)
            DrawTextColouredBradatro(g, Trim(Str(qty)) & " x " & game.Data.SFTypeObj(game.Data.SFObj(detailSF).Type).Name & " to " & game.Data.SFTypeObj(game.Data.SFTypeObj(game.Data.SFObj(detailSF).Type).UpgradeToo).Name, game.BradatroFont4, 340, 44, Color.White)
            DrawTextColouredBradatro(g, "Costs " & Trim(Str(cost)) & " supply", game.BradatroFont4, 340, 110, Color.White)
            ' A free upgrade needs no payer. Otherwise a missing HQ or too little supply sets
            ' reason. For example, supply 30 against a cost of 45 gives the "has only 30 supply"
            ' message.
            If cost > 0 Then
                If hq = -1 Then
                    reason = "The unit has no HQ to pay the supply."
                ElseIf game.Data.UnitObj(hq).Supply < cost Then
                    reason = game.Data.UnitObj(hq).Name & " has only " & Trim(Str(game.Data.UnitObj(hq).Supply)) & " supply."
                End If
            End If
        End If
        If reason.Length > 0 Then DrawTextColouredBradatro(g, reason, game.BradatroFont4, 340, 150, Color.Orange)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        listId = AddSubPart(New ListSubPartClass(ListObj, 7, 300, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 20, 58), 20, 58, 300, 128)
        ' The -, + and All buttons get True for that argument while no row is selected. Upgrade
        ' also gets True while a reason is shown.
        lessId = AddSubPart(New TextButtonPartClass("-", 50, "One less.", OwnBitmap, 340, 70, detailSF = -1, False, 28, 13, game.BradatroFont4), 340, 70, 50, 28, 1)
        moreId = AddSubPart(New TextButtonPartClass("+", 50, "One more.", OwnBitmap, 400, 70, detailSF = -1, False, 28, 13, game.BradatroFont4), 400, 70, 50, 28, 1)
        allId = AddSubPart(New TextButtonPartClass("All", 50, "All of them.", OwnBitmap, 460, 70, detailSF = -1, False, 28, 13, game.BradatroFont4), 460, 70, 50, 28, 1)
        upgradeId = AddSubPart(New TextButtonPartClass("Upgrade", 180, "", OwnBitmap, 820, 60, detailSF = -1 Or reason.Length > 0, False, 30, 13, game.BradatroFont4), 820, 60, 180, 30, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim unr As Integer
        Dim hq As Integer
        Dim cost As Integer

        ' SubPartCounter is the last index. The hit test uses strict bounds, so a click on a sub
        ' part's edge is missed.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case listId
                        ' The returned value is the data number stored with the row, which is an
                        ' SF number, or -1 when no row was hit.
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailSF = nr
                            qty = 1
                            View()
                        End If
                        Return wr
                    Case lessId
                        ' This can drop to 0. View's clamp lifts it back to 1.
                        qty = qty - 1
                        View()
                        Return wr
                    Case moreId
                        ' This can exceed the SF's Qty. View's clamp brings it back down.
                        qty = qty + 1
                        View()
                        Return wr
                    Case allId
                        If detailSF > -1 Then qty = game.Data.SFObj(detailSF).Qty
                        View()
                        Return wr
                    Case upgradeId
                        ' The unit, payer and supply are checked again because the game may have
                        ' changed since the panel was drawn. A refused upgrade returns with no
                        ' effect.
                        unr = TheUnit()
                        If unr = -1 Or detailSF = -1 Then Return wr
                        hq = Payer(unr)
                        cost = game.HandyFunctionsObj.CanUpgradeCost(detailSF, unr, qty)
                        If cost > 0 Then
                            If hq = -1 Then Return wr
                            If game.Data.UnitObj(hq).Supply < cost Then Return wr
                        End If
                        ' hq can be -1 here, but only when the cost is 0.
                        game.ProcessingObj.DoUpgrade(unr, detailSF, qty, hq)
                        ' The selection is reset so View rebuilds the list from the upgraded unit.
                        detailSF = -1
                        qty = 1
                        View()
                        wr.AddCommand(4, 18)
                        wr.AddCommand(4, 12)
                        Return wr
                    Case closeId
                        ' Closing the panel sets the order type back to 0 before the commands go
                        ' to the caller.
                        game.EditObj.OrderType = 0
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 44)
                        Return wr
                End Select
                ' A click on a sub part that matches no case still counts as handled.
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
