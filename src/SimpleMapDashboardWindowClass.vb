''' <summary>
''' The dashboard of the map editor screen (SimpleMapScreenClass, below its bar): the map's name and
''' size, and how many hexes each terrain and each regime holds, with the locations on it. Rename
''' changes the map's name; Edit Map puts the map tools (98) with the map below (12) in its place.
''' </summary>
Public Class SimpleMapDashboardWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids returned by AddSubPart in View. HandleMouseClick matches SubPartID against them, and
    ''' every View assigns them anew.
    ''' </summary>
    Dim renameId As Integer
    Dim editId As Integer
    Dim w As Integer
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - 50)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight - 50
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim map As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim terrain() As Integer
        Dim owner() As Integer
        Dim noOwner As Integer
        Dim s As String

        ' View runs from the constructor, DoRefresh and after a rename, so it first drops the old
        ' sub-parts and background before drawing again.
        RemoveAllSubParts()
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        map = game.EditObj.MapSelected
        ' With MapSelected outside 0 to MapCounter only a placeholder is drawn, and returning here
        ' adds no buttons, so no click in this window matches anything.
        If map < 0 Or map > game.Data.MapCounter Then
            DrawTextColouredBradatro(g, "No map", game.BradatroFont1, 30, 20, Color.White, True)
            g.Dispose()
            Exit Sub
        End If
        s = game.Data.MapObj(map).Name
        If IsNothing(s) Then s = ""
        ' A missing or empty name is shown as Map and the index, e.g. map 3 shows Map 3.
        If s.Length = 0 Then s = "Map " & Trim(Str(map))
        DrawTextColouredBradatro(g, s, game.BradatroFont1, 30, 20, Color.White, True)
        ' Width, height and LocCounter are highest indices, so each count is one more: MapWidth 49
        ' and MapHeight 29 show 50 x 30 hexes. The location count is taken from Data, not from the
        ' map.
        DrawTextColouredBradatro(g, Trim(Str(game.Data.MapObj(map).MapWidth + 1)) & " x " & Trim(Str(game.Data.MapObj(map).MapHeight + 1)) & " hexes, " & Trim(Str(game.Data.LocCounter + 1)) & " locations", game.BradatroFont3, 30, 70, Color.LightGray)

        ReDim terrain(game.Data.LandscapeTypeCounter)
        ReDim owner(game.Data.RegimeCounter + 1)
        noOwner = 0
        For x = 0 To game.Data.MapObj(map).MapWidth
            For y = 0 To game.Data.MapObj(map).MapHeight
                i = game.Data.MapObj(map).HexObj(x, y).LandscapeType
                ' Landscape types outside 0 to LandscapeTypeCounter are not counted, so the
                ' terrain totals can add up to less than the number of hexes.
                If i > -1 And i <= game.Data.LandscapeTypeCounter Then terrain(i) = terrain(i) + 1
                i = game.Data.MapObj(map).HexObj(x, y).Regime
                ' Each hex is counted either for a regime in 0 to RegimeCounter or as no owner,
                ' for -1 as for any other index, so the owner totals and noOwner together equal
                ' the hex count.
                If i > -1 And i <= game.Data.RegimeCounter Then
                    owner(i) = owner(i) + 1
                Else
                    noOwner = noOwner + 1
                End If
            Next y
        Next x
        DrawTextColouredBradatro(g, "Terrain", game.BradatroFont3, 30, 110, Color.White)
        y = 140
        For i = 0 To game.Data.LandscapeTypeCounter
            ' Only terrains present on the map are listed, 18 pixels apart. Once y reaches 20
            ' pixels above the bottom, further lines are skipped.
            If terrain(i) > 0 And y < h - 20 Then
                DrawTextColouredBradatro(g, game.Data.LandscapeTypeObj(i).Name & ": " & Trim(Str(terrain(i))), game.BradatroFont4, 30, y, Color.LightGray)
                y = y + 18
            End If
        Next i
        DrawTextColouredBradatro(g, "Owners", game.BradatroFont3, 400, 110, Color.White)
        y = 140
        For i = 0 To game.Data.RegimeCounter
            If owner(i) > 0 And y < h - 20 Then
                DrawTextColouredBradatro(g, game.Data.RegimeObj(i).Name & ": " & Trim(Str(owner(i))), game.BradatroFont4, 400, y, Color.LightGray)
                y = y + 18
            End If
        Next i
        DrawTextColouredBradatro(g, "No owner: " & Trim(Str(noOwner)), game.BradatroFont4, 400, y, Color.LightGray)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        renameId = AddSubPart(New TextButtonPartClass("Rename", 180, "Change the map's name.", OwnBitmap, w - 210, 30, False, False, 32, 13, game.BradatroFont4), w - 210, 30, 180, 32, 1)
        editId = AddSubPart(New TextButtonPartClass("Edit Map", 180, "Paint terrain, roads, owners and locations on the map.", OwnBitmap, w - 210, 70, False, False, 32, 13, game.BradatroFont4), w - 210, 70, 180, 32, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim s As String

        ' Hit tests use strict bounds, so a click on a button's border misses, and the first hit
        ' returns at once.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case renameId
                        ' InputBox returns an empty string on cancel, so cancelling or entering
                        ' nothing keeps the old name.
                        s = InputBox("Name of the map:", , game.Data.MapObj(game.EditObj.MapSelected).Name)
                        If Len(s) > 0 Then game.Data.MapObj(game.EditObj.MapSelected).Name = s
                        View()
                    Case editId
                        ' SimpleEditWindow is set before the three commands, which go back to the
                        ' caller in this order.
                        game.EditObj.SimpleEditWindow = 98
                        wr.AddCommand(1, 4)
                        wr.AddCommand(2, 98)
                        wr.AddCommand(2, 12)
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
