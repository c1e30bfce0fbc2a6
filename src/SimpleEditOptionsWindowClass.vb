''' <summary>
''' The options bar of the simple editor (the whole width, 50 high, on SimpleEditScreenClass and the
''' editor screens 18 to 21). Its tabs swap the panel below it with the codes the editor screens
''' share: remove the middle panel (1, 4) and the lower map (1, 5), add the tab's panel (95
''' dashboard, 100 regimes, 101 tables, 96 libraries, 98 map settings and 99 units, the last two
''' over the map 12) and redraw the bar (94); EditObj.SimpleEditWindow keeps the open tab. The
''' other buttons open the troop type, historical unit, officer and map editor screens (18 to 21)
''' and save the scenario. The top right corner is left to the screen's minimize and quit zones.
''' </summary>
Public Class SimpleEditOptionsWindowClass
    Inherits WindowClass

    Dim ButCounter As Integer
    Dim ButId(15) As Integer
    Dim ButCode(15) As Integer
    Dim saveId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, 50, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim names(15) As String
        Dim i As Integer
        Dim x As Integer

        RemoveAllSubParts()
        NewBackGroundAndClearAll(game.ScreenWidth, 50)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, game.ScreenWidth, 50, 25, 25, 30, 255)
        drawLine(g, 0, 49, game.ScreenWidth, 49, 90, 90, 100, 255)
        DrawTextColouredBradatro(g, "_", game.BradatroFont3, game.ScreenWidth - 45, 2, Color.White)
        DrawTextColouredBradatro(g, "X", game.BradatroFont3, game.ScreenWidth - 21, 4, Color.White)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        names(0) = "Dashboard" : ButCode(0) = 95
        names(1) = "Regimes" : ButCode(1) = 100
        names(2) = "Tables" : ButCode(2) = 101
        names(3) = "Libraries" : ButCode(3) = 96
        names(4) = "Map" : ButCode(4) = 98
        names(5) = "Units" : ButCode(5) = 99
        names(6) = "Troop Types" : ButCode(6) = 18
        names(7) = "Historicals" : ButCode(7) = 19
        names(8) = "Officers" : ButCode(8) = 20
        names(9) = "Map Tools" : ButCode(9) = 21
        ButCounter = 9
        x = 10
        For i = 0 To ButCounter
            ButId(i) = AddSubPart(New TextButtonPartClass(names(i), 100, "", OwnBitmap, x, 8, False, ButCode(i) = game.EditObj.SimpleEditWindow, 34, 13, game.BradatroFont4), x, 8, 100, 34, 1)
            x = x + 104
            If i = 5 Then x = x + 16
        Next i
        x = x + 16
        saveId = AddSubPart(New TextButtonPartClass("Save", 100, "Save the scenario.", OwnBitmap, x, 8, False, False, 34, 13, game.BradatroFont4), x, 8, 100, 34, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim k As Integer
        Dim code As Integer
        Dim s As String

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                If SubPartID(i) = saveId Then
                    s = game.HandyFunctionsObj.SaveSomething("SE1 Scenario file (*.se1)|*.se1", "Give save name...", game.AppPath_SAVEGAMES, False)
                    If Len(s) > 1 Then
                        game.Data.serialize(s)
                        game.HandyFunctionsObj.ZipFile(s)
                    End If
                    Return wr
                End If
                code = -1
                For k = 0 To ButCounter
                    If ButId(k) = SubPartID(i) Then code = ButCode(k)
                Next k
                If code = -1 Then Return wr
                If code < 95 Then
                    ' The editor screens.
                    wr.AddCommand(3, code)
                    Return wr
                End If
                game.EditObj.SimpleEditWindow = code
                wr.AddCommand(1, 4)
                wr.AddCommand(1, 5)
                wr.AddCommand(2, code)
                If code = 98 Or code = 99 Then wr.AddCommand(2, 12)
                wr.AddCommand(4, 94)
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
