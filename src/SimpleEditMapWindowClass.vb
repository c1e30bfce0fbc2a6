''' <summary>
''' The map tools of the simple editor (code 98, 300 high over the map that code 12 puts below it).
''' It sets the pencil MapWindowClass paints with in round 0: EditObj.PencilType (1 terrain, 2 road,
''' 3 owner, 4 location, 5 river), PencilData1 the chosen type (for terrain PencilData2 its first
''' sprite; an owner above RegimeCounter clears the owner), PencilMode 0 one
''' hex or 1 fill, PencilMode2 1 a line from the last hex. The selected hex is described.
''' </summary>
Public Class SimpleEditMapWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Index k holds the button for PencilType k + 1.
    ''' </summary>
    Dim TypeId(4) As Integer
    Dim listId As Integer
    Dim singleId As Integer
    Dim fillId As Integer
    Dim lineId As Integer
    Dim ListObj As ListClass
    Dim w As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 300)
        w = tGame.ScreenWidth
        ' Any PencilType outside 1 to 5 resets the pencil to terrain, with no type chosen (-1) and
        ' one-hex mode. PencilData2 is left as it was.
        If game.EditObj.PencilType < 1 Or game.EditObj.PencilType > 5 Then
            game.EditObj.PencilType = 1
            game.EditObj.PencilData1 = -1
            game.EditObj.PencilMode = 0
            game.EditObj.PencilMode2 = 0
        End If
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim names(4) As String
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer
        Dim s As String

        RemoveAllSubParts()
        NewBackGroundAndClearAll(w, 300)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, 300, 20, 20, 25, 255)
        drawLine(g, 0, 299, w, 299, 90, 90, 100, 255)
        DrawTextColouredBradatro(g, "Map Tools", game.BradatroFont2, 20, 10, Color.White, True)
        ' This is a warning only. The buttons below stay usable in any round.
        If game.Data.Round > 0 Then DrawTextColouredBradatro(g, "The map can only be painted in round 0.", game.BradatroFont4, 20, 270, Color.Orange)
        x = game.SelectX
        y = game.SelectY
        map = game.EditObj.MapSelected
        ' A selection of -1 in either coordinate means no hex is selected, and the description is
        ' skipped.
        If x > -1 And y > -1 Then
            DrawTextColouredBradatro(g, game.HandyFunctionsObj.GetHexName(x, y, map, True), game.BradatroFont3, 560, 50, Color.White)
            DrawTextColouredBradatro(g, "Terrain: " & game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).Name, game.BradatroFont4, 560, 80, Color.LightGray)
            i = game.Data.MapObj(map).HexObj(x, y).Regime
            s = "none"
            ' The owner index is range-checked. For example, -1, or the clearing value
            ' RegimeCounter + 1, shows "none".
            If i > -1 And i <= game.Data.RegimeCounter Then s = game.Data.RegimeObj(i).Name
            DrawTextColouredBradatro(g, "Owner: " & s, game.BradatroFont4, 560, 100, Color.LightGray)
            i = game.Data.MapObj(map).HexObj(x, y).Location
            s = "none"
            ' Only the location index is checked. Its Type is used directly as an index into
            ' LocTypeObj.
            If i > -1 And i <= game.Data.LocCounter Then s = game.Data.LocObj(i).Name & " (" & game.Data.LocTypeObj(game.Data.LocObj(i).Type).Name & ")"
            DrawTextColouredBradatro(g, "Location: " & s, game.BradatroFont4, 560, 120, Color.LightGray)
        End If
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        names(0) = "Terrain"
        names(1) = "Roads"
        names(2) = "Owner"
        names(3) = "Locations"
        names(4) = "Rivers"
        For i = 0 To 4
            ' Buttons stack 40 pixels apart from y 50, so Rivers (i = 4) sits at y 210.
            TypeId(i) = AddSubPart(New TextButtonPartClass(names(i), 110, "", OwnBitmap, 20, 50 + i * 40, False, game.EditObj.PencilType = i + 1, 32, 13, game.BradatroFont4), 20, 50 + i * 40, 110, 32, 1)
        Next i

        ListObj = New ListClass
        Select Case game.EditObj.PencilType
            Case 1
                ' Each entry carries its type index as data, so a selected row gives PencilData1
                ' directly.
                For i = 0 To game.Data.LandscapeTypeCounter
                    ListObj.add(game.Data.LandscapeTypeObj(i).Name, i)
                Next i
            Case 2
                For i = 0 To game.Data.RoadTypeCounter
                    ListObj.add(game.Data.RoadTypeObj(i).Name, i)
                Next i
            Case 3
                For i = 0 To game.Data.RegimeCounter
                    ListObj.add(game.Data.RegimeObj(i).Name, i)
                Next i
                ' With regimes 0 to 3, this entry carries 4, one above RegimeCounter.
                ListObj.add("No owner", game.Data.RegimeCounter + 1)
            Case 4
                For i = 0 To game.Data.LocTypeCounter
                    ListObj.add(game.Data.LocTypeObj(i).Name, i)
                Next i
            Case 5
                For i = 0 To game.Data.RiverTypeCounter
                    ListObj.add(game.Data.RiverTypeObj(i).Name, i)
                Next i
        End Select
        ' sel is the row whose data equals PencilData1. It stays -1 when nothing matches, such as
        ' right after a type switch sets -1. ListCount is the last index, so the loop includes it.
        sel = -1
        For i = 0 To ListObj.ListCount
            If ListObj.ListData(i) = game.EditObj.PencilData1 Then sel = i
        Next i
        listId = AddSubPart(New ListSubPartClass(ListObj, 13, 380, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 150, 50), 150, 50, 380, 224)
        ' One Hex is lit for mode 0 without line. Fill is lit for mode 1 alone; the Fill click
        ' also sets PencilMode2 to 0.
        singleId = AddSubPart(New TextButtonPartClass("One Hex", 120, "Paint the hex clicked.", OwnBitmap, w - 140, 50, False, game.EditObj.PencilMode = 0 And game.EditObj.PencilMode2 <> 1, 32, 13, game.BradatroFont4), w - 140, 50, 120, 32, 1)
        fillId = AddSubPart(New TextButtonPartClass("Fill", 120, "Paint the area of like hexes around the hex clicked.", OwnBitmap, w - 140, 90, False, game.EditObj.PencilMode = 1, 32, 13, game.BradatroFont4), w - 140, 90, 120, 32, 1)
        ' The fifth argument is True only for the owner and location pencils. These are the types
        ' for which a type switch in HandleMouseClick clears PencilMode2.
        lineId = AddSubPart(New TextButtonPartClass("Line", 120, "Paint a line from the last hex clicked.", OwnBitmap, w - 140, 130, game.EditObj.PencilType = 3 Or game.EditObj.PencilType = 4, game.EditObj.PencilMode = 0 And game.EditObj.PencilMode2 = 1, 32, 13, game.BradatroFont4), w - 140, 130, 120, 32, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim k As Integer
        Dim nr As Integer

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                ' Type buttons are checked first. Switching type clears the chosen type and sprite
                ' before the list is rebuilt.
                For k = 0 To 4
                    If SubPartID(i) = TypeId(k) Then
                        game.EditObj.PencilType = k + 1
                        game.EditObj.PencilData1 = -1
                        game.EditObj.PencilData2 = -1
                        If game.EditObj.PencilType = 3 Or game.EditObj.PencilType = 4 Then game.EditObj.PencilMode2 = 0
                        ' This View fills ListObj with the new type's entries, so ListData(0)
                        ' below reads from the right list. The second View then highlights that
                        ' entry.
                        View()
                        ' The list's first entry paints until another is chosen: the map's pencil
                        ' needs a type.
                        If ListObj.ListCount > -1 Then
                            game.EditObj.PencilData1 = ListObj.ListData(0)
                            ' For terrain, the pencil starts at sprite 0 of the type.
                            If game.EditObj.PencilType = 1 Then game.EditObj.PencilData2 = 0
                            View()
                        End If
                        Return wr
                    End If
                Next k
                Select Case SubPartID(i)
                    Case listId
                        ' Clicks are passed on relative to the list. SubPartFlag marks the list
                        ' for redraw, so there is no full View here.
                        SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        nr = SubPartList(i).GetSelect()
                        ' A click that leaves no row selected (-1) keeps the current pencil.
                        If nr > -1 Then
                            game.EditObj.PencilData1 = nr
                            game.EditObj.PencilData2 = -1
                            ' A new terrain type starts at sprite 0. Other pencils keep
                            ' PencilData2 at -1.
                            If game.EditObj.PencilType = 1 And nr > -1 Then game.EditObj.PencilData2 = 0
                        End If
                    Case singleId
                        ' Each mode button sets both fields, so exactly one of One Hex, Fill and
                        ' Line is lit after the View.
                        game.EditObj.PencilMode = 0
                        game.EditObj.PencilMode2 = 0
                        View()
                    Case fillId
                        game.EditObj.PencilMode = 1
                        game.EditObj.PencilMode2 = 0
                        View()
                    Case lineId
                        game.EditObj.PencilMode = 0
                        game.EditObj.PencilMode2 = 1
                        View()
                End Select
                ' Any hit part ends the handling with the flag set.
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
