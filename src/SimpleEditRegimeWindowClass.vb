''' <summary>
''' The regimes of the scenario (simple editor, code 100): Data.RegimeObj on the left, the chosen
''' one's name, people, player (AI or human), political points and colour on the right. Regimes are
''' added (Data.AddRegime), removed (Data.RemoveRegime) and moved up or down the order
''' (MoveRegimeLower, MoveRegimeHigher); values are changed with an input box.
''' </summary>
Public Class SimpleEditRegimeWindowClass
    Inherits WindowClass

    Dim listId As Integer
    Dim addId As Integer
    Dim removeId As Integer
    Dim upId As Integer
    Dim downId As Integer
    Dim nameId As Integer
    Dim peopleId As Integer
    Dim aiId As Integer
    Dim ppId As Integer
    Dim colourId As Integer
    Dim ListObj As ListClass
    ''' <summary>
    ''' Index into RegimeObj of the regime shown on the right, or -1 for none. The buttons and the
    ''' list selection follow it.
    ''' </summary>
    Dim detailReg As Integer
    Dim w As Integer
    ''' <summary>
    ''' The panel height is the screen height less the 50-pixel bar above it.
    ''' </summary>
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - 50)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight - 50
        detailReg = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim rows As Integer
        Dim s As String
        Dim none As Boolean

        RemoveAllSubParts()
        ' A selection beyond RegimeCounter is dropped before RegimeObj is read, so a shrunken
        ' regime list cannot be indexed past its end.
        If detailReg > game.Data.RegimeCounter Then detailReg = -1
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        DrawTextColouredBradatro(g, "Regimes", game.BradatroFont1, 30, 20, Color.White, True)
        If detailReg > -1 Then
            With game.Data.RegimeObj(detailReg)
                ' The swatch uses the regime's own red, green and blue values.
                DrawBlock(g, 420, 72, 30, 30, .Red, .Green, .Blue, 255)
                DrawTextColouredBradatro(g, .Name, game.BradatroFont2, 460, 70, Color.White, True)
                s = "?"
                ' A People value outside 0 to PeopleCounter shows "?" instead of being indexed.
                If .People > -1 And .People <= game.Data.PeopleCounter Then s = game.Data.PeopleObj(.People).Name
                DrawTextColouredBradatro(g, "People: " & s, game.BradatroFont4, 420, 116, Color.LightGray)
                If .AI Then
                    s = "AI"
                Else
                    s = "Human"
                End If
                DrawTextColouredBradatro(g, "Player: " & s, game.BradatroFont4, 420, 136, Color.LightGray)
                ' Str puts a leading space before non-negative numbers, and Trim removes it.
                DrawTextColouredBradatro(g, "Political points: " & Trim(Str(.ResPts)), game.BradatroFont4, 420, 156, Color.LightGray)
                DrawTextColouredBradatro(g, "Colour: " & Trim(Str(.Red)) & ", " & Trim(Str(.Green)) & ", " & Trim(Str(.Blue)), game.BradatroFont4, 420, 176, Color.LightGray)
            End With
        End If
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ListObj = New ListClass
        For i = 0 To game.Data.RegimeCounter
            ' Entry data is the regime index, and the label repeats it, as in "0. " followed by
            ' the name.
            ListObj.add(Trim(Str(i)) & ". " & game.Data.RegimeObj(i).Name, i)
        Next i
        ' Rows are 16 pixels high. For h = 718, Int(608 / 16) - 1 = 37, and the list height is (37
        ' + 1) * 16 = 608, ending at y 678, within the panel.
        rows = Int((h - 110) / 16) - 1
        listId = AddSubPart(New ListSubPartClass(ListObj, rows, 370, detailReg, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 30, 70), 30, 70, 370, (rows + 1) * 16)
        ' The regime buttons receive none as their fifth argument. Move Up also receives it at
        ' index 0, and Move Down at the last index.
        none = detailReg = -1
        addId = AddSubPart(New TextButtonPartClass("Add", 180, "", OwnBitmap, w - 210, 30, False, False, 32, 13, game.BradatroFont4), w - 210, 30, 180, 32, 1)
        removeId = AddSubPart(New TextButtonPartClass("Remove", 180, "", OwnBitmap, w - 210, 70, none, False, 32, 13, game.BradatroFont4), w - 210, 70, 180, 32, 1)
        upId = AddSubPart(New TextButtonPartClass("Move Up", 180, "", OwnBitmap, w - 210, 110, none Or detailReg = 0, False, 32, 13, game.BradatroFont4), w - 210, 110, 180, 32, 1)
        downId = AddSubPart(New TextButtonPartClass("Move Down", 180, "", OwnBitmap, w - 210, 150, none Or detailReg = game.Data.RegimeCounter, False, 32, 13, game.BradatroFont4), w - 210, 150, 180, 32, 1)
        nameId = AddSubPart(New TextButtonPartClass("Name", 180, "", OwnBitmap, w - 210, 200, none, False, 32, 13, game.BradatroFont4), w - 210, 200, 180, 32, 1)
        peopleId = AddSubPart(New TextButtonPartClass("People", 180, "", OwnBitmap, w - 210, 240, none, False, 32, 13, game.BradatroFont4), w - 210, 240, 180, 32, 1)
        aiId = AddSubPart(New TextButtonPartClass("AI / Human", 180, "", OwnBitmap, w - 210, 280, none, False, 32, 13, game.BradatroFont4), w - 210, 280, 180, 32, 1)
        ppId = AddSubPart(New TextButtonPartClass("Political Points", 180, "", OwnBitmap, w - 210, 320, none, False, 32, 13, game.BradatroFont4), w - 210, 320, 180, 32, 1)
        colourId = AddSubPart(New TextButtonPartClass("Colour", 180, "Red, green, blue.", OwnBitmap, w - 210, 360, none, False, 32, 13, game.BradatroFont4), w - 210, 360, 180, 32, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim s As String
        Dim parts() As String

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                If SubPartID(i) = listId Then
                    ' The value Click returns is taken as the chosen regime index. A result of -1
                    ' keeps the current selection.
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                    SubPartFlag(i) = True
                    If nr > -1 Then
                        detailReg = nr
                        View()
                    End If
                    Return wr
                End If
                If SubPartID(i) = addId Then
                    game.Data.AddRegime()
                    ' After AddRegime the selection moves to the highest index, RegimeCounter.
                    detailReg = game.Data.RegimeCounter
                    View()
                    Return wr
                End If
                ' Every remaining button works on a chosen regime, so with none chosen the click
                ' does nothing.
                If detailReg = -1 Then Return wr
                Select Case SubPartID(i)
                    Case removeId
                        ' Once the regime is removed, its index may be out of range or point at
                        ' another regime, so the selection is cleared.
                        If MsgBox("Remove " & game.Data.RegimeObj(detailReg).Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            game.Data.RemoveRegime(detailReg)
                            detailReg = -1
                        End If
                    Case upId
                        If detailReg > 0 Then
                            ' detailReg drops by one together with the call, for example from 3 to
                            ' 2. The guard above keeps index 0 from going to -1.
                            game.Data.MoveRegimeLower(detailReg)
                            detailReg = detailReg - 1
                        End If
                    Case downId
                        ' The upper bound mirrors the Move Up guard, so detailReg never passes
                        ' RegimeCounter.
                        If detailReg < game.Data.RegimeCounter Then
                            game.Data.MoveRegimeHigher(detailReg)
                            detailReg = detailReg + 1
                        End If
                    Case nameId
                        s = InputBox("Name:", , game.Data.RegimeObj(detailReg).Name)
                        ' An empty answer, which includes Cancel, leaves the name unchanged.
                        If Len(s) > 0 Then game.Data.RegimeObj(detailReg).Name = s
                    Case peopleId
                        s = InputBox("People number (0 to " & Trim(Str(game.Data.PeopleCounter)) & "):", , Trim(Str(game.Data.RegimeObj(detailReg).People)))
                        If Len(s) > 0 Then
                            ' Val reads the leading number, so "2x" gives 2. Text without a number
                            ' gives 0, which passes the range check. Values above PeopleCounter
                            ' are ignored.
                            nr = CInt(Val(s))
                            If nr >= 0 And nr <= game.Data.PeopleCounter Then game.Data.RegimeObj(detailReg).People = nr
                        End If
                    Case aiId
                        game.Data.RegimeObj(detailReg).AI = Not game.Data.RegimeObj(detailReg).AI
                    Case ppId
                        s = InputBox("Political points:", , Trim(Str(game.Data.RegimeObj(detailReg).ResPts)))
                        ' Any non-empty text is stored through Val, so "abc" sets 0 political
                        ' points.
                        If Len(s) > 0 Then game.Data.RegimeObj(detailReg).ResPts = CInt(Val(s))
                    Case colourId
                        s = InputBox("Colour as red, green, blue (0 to 255):", , Trim(Str(game.Data.RegimeObj(detailReg).Red)) & "," & Trim(Str(game.Data.RegimeObj(detailReg).Green)) & "," & Trim(Str(game.Data.RegimeObj(detailReg).Blue)))
                        ' Cancel gives an empty string, which splits into one part, so nothing
                        ' changes. Each of three parts is clamped to 0 to 255, so "300, -5, 128"
                        ' gives 255, 0, 128.
                        parts = s.Split(","c)
                        If parts.Length = 3 Then
                            game.Data.RegimeObj(detailReg).Red = Math.Max(0, Math.Min(255, CInt(Val(parts(0)))))
                            game.Data.RegimeObj(detailReg).Green = Math.Max(0, Math.Min(255, CInt(Val(parts(1)))))
                            game.Data.RegimeObj(detailReg).Blue = Math.Max(0, Math.Min(255, CInt(Val(parts(2)))))
                        End If
                End Select
                ' Every handled button ends in a View, so the details, the list and the button
                ' states reflect the change.
                View()
                Return wr
            End If
        Next i
        ' A click outside every part returns with the flag unset.
        Return wr
    End Function
End Class
