''' <summary>
''' The terrain replacements of the map editor screen (SimpleMapScreenClass, code 112): every hex of
''' the chosen terrain on the selected map becomes the other chosen terrain (its first sprite; a sea
''' terrain loses its owner, as when painted on the map). The number of hexes changed is shown.
''' </summary>
Public Class SimpleMapReplacementsWindowClass
    Inherits WindowClass

    Dim fromListId As Integer
    Dim toListId As Integer
    Dim replaceId As Integer
    Dim FromListObj As ListClass
    Dim ToListObj As ListClass
    ''' <summary>
    ''' Landscape indices chosen in the two lists, -1 until chosen. View selects them again when it
    ''' rebuilds the lists.
    ''' </summary>
    Dim fromType As Integer
    Dim toType As Integer
    ''' <summary>
    ''' Hexes changed by the last replace. The value -1, before any replace, hides the result line;
    ''' after a replace the line stays until the next one, even when the choices change.
    ''' </summary>
    Dim lastCount As Integer
    Dim w As Integer
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - 50)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight - 50
        fromType = -1
        toType = -1
        lastCount = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim sel2 As Integer
        Dim rows As Integer

        RemoveAllSubParts()
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        DrawTextColouredBradatro(g, "Terrain Replacements", game.BradatroFont1, 30, 20, Color.White, True)
        DrawTextColouredBradatro(g, "Replace", game.BradatroFont3, 30, 70, Color.LightGray)
        DrawTextColouredBradatro(g, "by", game.BradatroFont3, 380, 70, Color.LightGray)
        If lastCount > -1 Then DrawTextColouredBradatro(g, Trim(Str(lastCount)) & " hexes replaced.", game.BradatroFont3, 730, 150, Color.LightGreen)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ' The lists are rebuilt on every View with each landscape index as item data, so a click
        ' returns the index itself.
        FromListObj = New ListClass
        ToListObj = New ListClass
        sel = -1
        sel2 = -1
        For i = 0 To game.Data.LandscapeTypeCounter
            FromListObj.add(game.Data.LandscapeTypeObj(i).Name, i)
            ToListObj.add(game.Data.LandscapeTypeObj(i).Name, i)
            If i = fromType Then sel = i
            If i = toType Then sel2 = i
        Next i
        ' Rows fit 16-pixel lines into the height: h 718 gives Int(578 / 16) - 1 = 35 rows, and
        ' each list is (35 + 1) * 16 = 576 pixels high.
        rows = Int((h - 140) / 16) - 1
        fromListId = AddSubPart(New ListSubPartClass(FromListObj, rows, 330, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 30, 100), 30, 100, 330, (rows + 1) * 16)
        toListId = AddSubPart(New ListSubPartClass(ToListObj, rows, 330, sel2, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 380, 100), 380, 100, 330, (rows + 1) * 16)
        ' Disabled while either terrain is unchosen or both are the same. HandleMouseClick checks
        ' the same condition again before touching any hex.
        replaceId = AddSubPart(New TextButtonPartClass("Replace", 180, "", OwnBitmap, 730, 100, fromType = -1 Or toType = -1 Or fromType = toType, False, 32, 13, game.BradatroFont4), 730, 100, 180, 32, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim map As Integer
        Dim hx As Integer
        Dim hy As Integer

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case fromListId
                        ' The click is passed relative to the list. A result below 0 means no item
                        ' was hit and leaves the choice unchanged.
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            fromType = nr
                            View()
                        End If
                    Case toListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            toType = nr
                            View()
                        End If
                    Case replaceId
                        ' The guard repeats the button's disabled condition, so a replace never
                        ' runs with an unchosen or unchanged terrain.
                        If fromType = -1 Or toType = -1 Or fromType = toType Then Return wr
                        map = game.EditObj.MapSelected
                        ' Counting restarts at 0 for each replace, so 0 is shown when no hex had
                        ' the from terrain.
                        lastCount = 0
                        For hx = 0 To game.Data.MapObj(map).MapWidth
                            For hy = 0 To game.Data.MapObj(map).MapHeight
                                If game.Data.MapObj(map).HexObj(hx, hy).LandscapeType = fromType Then
                                    game.Data.MapObj(map).HexObj(hx, hy).LandscapeType = toType
                                    ' The hex takes sprite 0 of its new terrain whatever sprite it
                                    ' had.
                                    game.Data.MapObj(map).HexObj(hx, hy).SpriteNr = 0
                                    ' Only a sea target clears the owner. Replacing with land
                                    ' keeps each hex's regime.
                                    If game.Data.LandscapeTypeObj(toType).IsSea Then game.Data.MapObj(map).HexObj(hx, hy).Regime = -1
                                    lastCount = lastCount + 1
                                End If
                            Next hy
                        Next hx
                        ' Redrawn so the new count appears.
                        View()
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
