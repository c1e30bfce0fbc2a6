''' <summary>
''' One officer's full information (pop-up 4, asked for by the officer pool's BIO and FULL INFO):
''' portrait, name, modifiers, staff, political value, experience, the officer's stats and the
''' biography. The officer is EditObj.OfficerHisOverrule when set (the chosen pool officer), else
''' the one of the order unit. CLOSE or Esc closes the pop-up.
''' </summary>
Public Class OfficerInfoWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The officer shown (HistoricalUnitObj index).
    ''' </summary>
    Public His As Integer
    Dim TAid As Integer
    Dim closeId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 800, 600, 8)
        Dim g As Graphics
        Dim i, y As Integer
        Dim s As String

        ' As OfficerPoolPopupClass reads it: a positive override is used once and reset to -1.
        If game.EditObj.OfficerHisOverrule <= 0 Then
            His = game.Data.UnitObj(game.EditObj.OrderUnit).Historical
        Else
            His = game.EditObj.OfficerHisOverrule
        End If
        game.EditObj.OfficerHisOverrule = -1

        NewBackGroundAndClearAll(800, 600)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 800, 600)
        BackBitmap = OwnBitmap.Clone
        DrawTextColouredBradatro(g, "OFFICER INFO", game.BradatroFont8b, 20, 14, Color.White)
        DrawOfficer(g, His, 20, 40, 130, 144)
        DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(His).CommanderName, game.BradatroFont6, 170, 44, Color.White)
        DrawTextColouredBradatro(g, "Combat modifier: " & Trim(Str(game.Data.HistoricalUnitObj(His).CombatMod)) & "%", game.BradatroFont4, 170, 90, Color.White)
        DrawTextColouredBradatro(g, "Morale modifier: " & Trim(Str(game.Data.HistoricalUnitObj(His).MoraleMod)) & "%", game.BradatroFont4, 170, 112, Color.White)
        DrawTextColouredBradatro(g, "Staff points: " & Trim(Str(game.Data.HistoricalUnitObj(His).StaffSize)), game.BradatroFont4, 170, 134, Color.White)
        DrawTextColouredBradatro(g, "Political value: " & Trim(Str(game.Data.HistoricalUnitObj(His).PP)), game.BradatroFont4, 170, 156, Color.White)
        DrawTextColouredBradatro(g, "Experience: " & Trim(Str(game.Data.HistoricalUnitObj(His).Xp)), game.BradatroFont4, 170, 178, Color.White)

        ' The stats the pool shows as icons, here with their names; hidden types are left out there
        ' and here.
        y = 90
        For i = 0 To game.Data.HistoricalUnitObj(His).HisVarCount
            If game.Data.HistoricalUnitObj(His).HisVarType(i) > 99 OrElse game.Data.TempString(1400 + game.Data.HistoricalUnitObj(His).HisVarType(i)) <> "1" Then
                s = game.Data.TempString(1200 + game.Data.HistoricalUnitObj(His).HisVarType(i)) & ": " & Trim(Str(game.Data.HistoricalUnitObj(His).HisVarValue(i)))
                DrawTextColouredBradatro(g, s, game.BradatroFont4, 480, y, Color.White)
                y += 22
            End If
        Next i
        DrawTextColouredBradatro(g, "BIOGRAPHY", game.BradatroFont8b, 20, 300, Color.White)
        g.Dispose()

        TAid = AddSubPart(New TextAreaClass2(game, 760, 12, game.BradatroFont8c, game.Data.HistoricalUnitObj(His).Descript, 14, BackBitmap, 20, 320, False), 20, 320, 760, 196)
        closeId = AddSubPart(New TextButtonPartClass("CLOSE", 200, "Click to return.", OwnBitmap, 300, 545, False, False, 40, , game.BradatroFont4), 300, 545, 200, 40, 1)
    End Sub

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim wr As New WindowReturnClass
        If nr = 27 Then
            wr.AddCommand(6, 0)
            wr.SetFlag(True)
        End If
        Return wr
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = TAid Then
                    SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                    SubPartFlag(i) = True
                    wr.SetFlag(True)
                ElseIf SubPartID(i) = closeId Then
                    wr.AddCommand(6, 0)
                    wr.SetFlag(True)
                End If
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
