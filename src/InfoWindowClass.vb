''' <summary>
''' The info bar of the classic play screen (20 high, over the whole width between the map and the
''' order bar): the hex under the mouse, or the selected hex when the mouse is off the map, with its
''' terrain, owner, location and the number of units the regime sees there. PlayScreenClass refreshes it with code 29.
''' </summary>
Public Class InfoWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 20)
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer
        Dim s As String
        Dim reg As Integer
        Dim loc As Integer
        Dim i As Integer
        Dim n As Integer

        NewBackGroundAndClearAll(game.ScreenWidth, 20)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, game.ScreenWidth, 20, 10, 10, 15, 255)
        map = game.EditObj.MapSelected
        x = game.SelectX
        y = game.SelectY
        If game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1 Then
            x = game.EditObj.MouseOverX
            y = game.EditObj.MouseOverY
        End If
        If x > -1 And y > -1 And map > -1 And map <= game.Data.MapCounter Then
            If x <= game.Data.MapObj(map).MapWidth And y <= game.Data.MapObj(map).MapHeight Then
                s = game.HandyFunctionsObj.GetHexName(x, y, map, True)
                s = s & "   " & game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).Name
                reg = game.Data.MapObj(map).HexObj(x, y).Regime
                If reg > -1 And reg <= game.Data.RegimeCounter Then s = s & "   Owner: " & game.Data.RegimeObj(reg).Name
                loc = game.Data.MapObj(map).HexObj(x, y).Location
                If loc > -1 And loc <= game.Data.LocCounter Then s = s & "   " & game.Data.LocObj(loc).Name & " (" & game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Name & ")"
                n = 0
                For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
                    If game.HandyFunctionsObj.CanWeSeeUnit(game.Data.MapObj(map).HexObj(x, y).UnitList(i), game.Data.Turn) > 0 Then n = n + 1
                Next i
                If n > 0 Then s = s & "   Units: " & Trim(Str(n))
                DrawTextColouredBradatro(g, s, game.BradatroFont4, 10, 2, Color.White)
            End If
        End If
        g.Dispose()
    End Sub
End Class
