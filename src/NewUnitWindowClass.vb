''' <summary>
''' The new unit panel of the classic play screen (1024 by 200 in the bottom slot, code 28): raises
''' an empty unit in the selected hex through ProcessingObj.NewUnit, for RuleVar(46) political
''' points after round 0. The new unit is put under the selected HQ (or the HQ of the selected unit)
''' and becomes the selected unit, ready to receive troops by transfer. NewUnit2WindowClass raises
''' an HQ the same way.
''' </summary>
Public Class NewUnitWindowClass
    Inherits WindowClass

    Dim createId As Integer
    Dim closeId As Integer
    ''' <summary>
    ''' True when this panel raises an HQ.
    ''' </summary>
    Protected MakeHQ As Boolean

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        MakeHQ = False
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' The cost in political points (nothing in round 0).
    ''' </summary>
    Private Function Cost() As Integer
        If game.Data.Round = 0 Then Return 0
        If MakeHQ Then Return game.Data.RuleVar(47)
        Return game.Data.RuleVar(46)
    End Function

    ''' <summary>
    ''' The HQ the new unit goes under: the selected unit when it is an own HQ, else its HQ, -1 none.
    ''' </summary>
    Private Function ParentHQ() As Integer
        Dim unr As Integer
        unr = game.EditObj.UnitSelected
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return -1
        If game.Data.UnitObj(unr).IsHQ Then Return unr
        Return game.Data.UnitObj(unr).HQ
    End Function

    ''' <summary>
    ''' "" when a unit can be raised in the selected hex now, else the reason it can not.
    ''' </summary>
    Private Function CanRaise() As String
        If game.SelectX < 0 Or game.SelectY < 0 Then Return "No hex selected."
        If game.Data.Round > 0 Then
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.Turn Then Return "Not your hex."
        Else
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1 Then Return "The hex has no owner."
        End If
        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > 14 Then Return "Already 16 units in the hex."
        If Cost() > game.Data.RegimeObj(game.Data.Turn).ResPts Then Return "Not enough political points."
        Return ""
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim s As String
        Dim reason As String
        Dim hq As Integer

        RemoveAllSubParts()
        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        If MakeHQ Then
            s = "New HQ"
        Else
            s = "New Unit"
        End If
        If game.SelectX > -1 And game.SelectY > -1 Then s = s & " in " & game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, True)
        DrawTextColouredBradatro(g, s, game.BradatroFont3, 20, 10, Color.White, True)
        If MakeHQ Then
            s = "An HQ commands units, gives them supply and transport and can have an officer."
        Else
            s = "A new unit starts without troops; transfer troops into it from another unit."
        End If
        DrawTextColouredBradatro(g, s, game.BradatroFont4, 20, 50, Color.LightGray)
        DrawTextColouredBradatro(g, "Cost: " & Trim(Str(Cost())) & " political points (you have " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)) & ")", game.BradatroFont4, 20, 76, Color.White)
        hq = ParentHQ()
        If hq > -1 Then DrawTextColouredBradatro(g, "It will be placed under " & game.Data.UnitObj(hq).Name & ".", game.BradatroFont4, 20, 100, Color.White)
        reason = CanRaise()
        If reason.Length > 0 Then DrawTextColouredBradatro(g, reason, game.BradatroFont4, 20, 150, Color.Orange)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        createId = AddSubPart(New TextButtonPartClass("Raise", 180, "", OwnBitmap, 820, 60, reason.Length > 0, False, 30, 13, game.BradatroFont4), 820, 60, 180, 30, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim hq As Integer
        Dim r As OrderResult

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                If SubPartID(i) = createId Then
                    If CanRaise().Length > 0 Then Return wr
                    hq = ParentHQ()
                    r = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, MakeHQ, game.Data.Turn)
                    If r.OK Then
                        If hq > -1 Then game.ProcessingObj.SetUnitHq(r.Data, hq)
                        game.EditObj.UnitSelected = r.Data
                    End If
                    View()
                    wr.AddCommand(4, 12)
                    wr.AddCommand(4, 18)
                    wr.AddCommand(4, 66)
                    wr.AddCommand(4, 44)
                    Return wr
                ElseIf SubPartID(i) = closeId Then
                    game.EditObj.OrderType = 0
                    wr.AddCommand(1, 5)
                    wr.AddCommand(2, 20)
                    wr.AddCommand(4, 44)
                    Return wr
                End If
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
