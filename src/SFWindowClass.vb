''' <summary>
''' The troop type screen (1024 by 768, SFScreenClass when the order type is neither research nor
''' the model designer): the troop types in play for the regime whose turn it is, and all values of
''' the chosen one (EditObj.TempSFType when a panel sent it here): its picture, description, theater,
''' movement, supply and fuel use, and its attack and hit points against every unit group named in
''' Data.TempString(400 + group). Back returns to the play screen RuleVar(839) picks; the panel that
''' sent it here (CameFrom) is rebuilt there.
''' </summary>
Public Class SFWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Refreshed on every View call, because each call removes all sub-parts and adds the list and
    ''' Back button again under new IDs. HandleMouseClick compares against these two fields.
    ''' </summary>
    Dim listId As Integer
    Dim backId As Integer
    Dim ListObj As ListClass
    Dim detailType As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768)
        ' The constructor reads the same TempSFType that a list click writes. Reopening the screen
        ' therefore shows the type that was chosen last.
        detailType = game.EditObj.TempSFType
        If detailType > game.Data.SFTypeCounter Then detailType = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim t As Integer
        Dim y As Integer
        Dim s As String

        ' Clears the old list and button before they are rebuilt. Without this step, each refresh
        ' would stack a new copy on top.
        RemoveAllSubParts()
        ListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.SFTypeCounter
            ' A type is listed when it is not hidden and its ModelRegime is -1 or the current
            ' turn. The shown type is also listed even when it belongs to another regime. Example:
            ' a type with ModelRegime 2 on regime 1's turn is left out unless it is detailType.
            If Not game.Data.SFTypeObj(i).DontShowInList And (game.Data.SFTypeObj(i).ModelRegime = -1 Or game.Data.SFTypeObj(i).ModelRegime = game.Data.Turn Or i = detailType) Then
                ListObj.add(game.Data.SFTypeObj(i).Name, i)
                ' ListCount is read right after the add, so sel is the position of the shown type
                ' as the list reports it. sel stays -1 when detailType is -1 or is filtered out.
                If i = detailType Then sel = ListObj.ListCount
            End If
        Next i

        NewBackGroundAndClearAll(1024, 768)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 768)
        DrawTextColouredBradatro(g, "Troop Types", game.BradatroFont1, 30, 20, Color.White, True)
        t = detailType
        ' With detailType at -1, only the frame, the title and the list are drawn.
        If t > -1 Then
            If game.Data.SFTypeObj(t).SymbolSpriteID > -1 Then
                DrawWithArtCode(g, BitmapStore.GetBitmap(game.Data.SFTypeObj(t).SymbolSpriteID), 114, 84, t, game.Data.RegimeObj(game.Data.Turn).People, 340, 70)
            End If
            DrawTextColouredBradatro(g, game.Data.SFTypeObj(t).Name, game.BradatroFont2, 470, 70, Color.White, True)
            ' The five stat lines sit 18 pixels apart, from y 104 to 176. The description starts
            ' at a fixed 200 below them.
            y = 104
            s = "Theater " & Trim(Str(game.Data.SFTypeObj(t).Theater)) & ", unit group " & game.Data.TempString(400 + game.Data.SFTypeObj(t).UnitGroup) & ", move type " & Trim(Str(game.Data.SFTypeObj(t).MoveType))
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 470, y, Color.LightGray)
            y = y + 18
            s = "Power " & Trim(Str(game.Data.SFTypeObj(t).PowerPts)) & ", weight " & Trim(Str(game.Data.SFTypeObj(t).Weight)) & ", carries " & Trim(Str(game.Data.SFTypeObj(t).CarryCap)) & ", staff " & Trim(Str(game.Data.SFTypeObj(t).StaffPts))
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 470, y, Color.LightGray)
            y = y + 18
            s = "Supply need " & Trim(Str(game.Data.SFTypeObj(t).BasicSupplyNeed)) & ", for attack " & Trim(Str(game.Data.SFTypeObj(t).SupplyForAttack)) & ", fuel to move " & Trim(Str(game.Data.SFTypeObj(t).FuelForMove)) & ", to attack " & Trim(Str(game.Data.SFTypeObj(t).FuelForAttack))
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 470, y, Color.LightGray)
            y = y + 18
            s = "Attacks " & Trim(Str(game.Data.SFTypeObj(t).Attacks)) & ", initiative " & Trim(Str(game.Data.SFTypeObj(t).Initiative)) & " / " & Trim(Str(game.Data.SFTypeObj(t).InitiativeDef)) & ", recon " & Trim(Str(game.Data.SFTypeObj(t).ReconPts)) & ", hide " & Trim(Str(game.Data.SFTypeObj(t).HidePts))
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 470, y, Color.LightGray)
            y = y + 18
            s = "Ranged " & Trim(Str(game.Data.SFTypeObj(t).ArtRange)) & ", anti-air " & Trim(Str(game.Data.SFTypeObj(t).AARange)) & ", AP x" & Format(game.Data.SFTypeObj(t).ApMod, "0.00")
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 470, y, Color.LightGray)
            y = 200
            s = game.Data.SFTypeObj(t).Description
            ' A type with no description skips the text block, and the table still starts at 330.
            If Not IsNothing(s) Then
                DrawTextColouredConsoleMultiline(g, s, game.BradatroFont4, 340, y, Color.White, 650, 120, False)
            End If
            y = 330
            DrawTextColouredBradatro(g, "Versus", game.BradatroFont3, 340, y, Color.White)
            DrawTextColouredBradatro(g, "Attack", game.BradatroFont3, 560, y, Color.White)
            DrawTextColouredBradatro(g, "Defence", game.BradatroFont3, 660, y, Color.White)
            DrawTextColouredBradatro(g, "Hit points", game.BradatroFont3, 770, y, Color.White)
            DrawTextColouredBradatro(g, "Def. hits", game.BradatroFont3, 880, y, Color.White)
            y = y + 26
            ' Group names are read from slots 400 to 499. Empty or Nothing names are skipped. Rows
            ' start at y 356 and stop before 700, so at most 20 rows fit, the last at 698.
            For i = 0 To 99
                s = game.Data.TempString(400 + i)
                If Not IsNothing(s) Then
                    If s.Length > 0 And y < 700 Then
                        DrawTextColouredBradatro(g, s, game.BradatroFont4, 340, y, Color.LightGray)
                        DrawTextColouredBradatro(g, Trim(Str(game.Data.SFTypeObj(t).AttackPower(i))), game.BradatroFont4, 560, y, Color.White)
                        DrawTextColouredBradatro(g, Trim(Str(game.Data.SFTypeObj(t).AttackPowerDef(i))), game.BradatroFont4, 660, y, Color.White)
                        DrawTextColouredBradatro(g, Trim(Str(game.Data.SFTypeObj(t).HitPoints(i))), game.BradatroFont4, 770, y, Color.White)
                        DrawTextColouredBradatro(g, Trim(Str(game.Data.SFTypeObj(t).HitPointsDef(i))), game.BradatroFont4, 880, y, Color.White)
                        y = y + 18
                    End If
                End If
            Next i
        End If
        ' The background is cloned after all drawing but before the list and button are added.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ' sel is passed in so the shown type appears selected in the list.
        listId = AddSubPart(New ListSubPartClass(ListObj, 39, 290, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 30, 70), 30, 70, 290, 640)
        backId = AddSubPart(New TextButtonPartClass("Back", 200, "", OwnBitmap, 800, 716, False, False, 34, 14, game.BradatroFont3), 800, 716, 200, 34, 1)
    End Sub

    Private Function Leave() As WindowReturnClass
        Dim wr As New WindowReturnClass
        ' OrderType is reset before the command is returned.
        game.EditObj.OrderType = 0
        ' RuleVar(839) chooses the second argument of command 3: 0 gives 3, and any other value
        ' gives 11.
        If game.Data.RuleVar(839) = 0 Then
            wr.AddCommand(3, 3)
        Else
            wr.AddCommand(3, 11)
        End If
        wr.SetFlag(True)
        Return wr
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        ' Escape leaves the same way as the Back button. Any other key returns an empty result.
        If nr = VK_ESCAPE Then Return Leave()
        Return New WindowReturnClass
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer

        For i = 0 To SubPartCounter
            ' The bounds tests are strict, so a click on a sub-part's edge pixel misses it. The
            ' first sub-part that contains the click decides the result.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                If SubPartID(i) = listId Then
                    ' The click is passed on in coordinates relative to the list. A result below 0
                    ' leaves the shown type unchanged.
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                    SubPartFlag(i) = True
                    If nr > -1 Then
                        detailType = nr
                        ' Written back so the next SFWindowClass opens on the same type.
                        game.EditObj.TempSFType = nr
                        View()
                    End If
                    Return wr
                End If
                If SubPartID(i) = backId Then Return Leave()
                ' A hit on any other sub-part still sets the flag but does nothing else.
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
