''' <summary>
''' The troop type editor (SimpleTroopTypeScreenClass, screen 18, the whole screen): the troop types
''' (Data.SFTypeObj) on the left, the chosen type's values on the right. A value is chosen and
''' changed (asked for with an input box, the description in the long-text editor, Form2); types
''' are added (Data.AddSFType), copied (a clone added after the last) and removed
''' (Data.RemoveSFType). Figurines opens the chosen type's dynamic graphics editor (pop-up 52).
''' Editor puts the simple editor's bar (94) and dashboard (95) in place of this window.
''' </summary>
Public Class SimpleTroopTypeWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids from the last View, matched against SubPartID in HandleMouseClick. Each View assigns
    ''' them anew.
    ''' </summary>
    Dim typeListId As Integer
    Dim fieldListId As Integer
    Dim editId As Integer
    Dim addId As Integer
    Dim copyId As Integer
    Dim removeId As Integer
    Dim editorId As Integer
    Dim gfxId As Integer
    Dim TypeListObj As ListClass
    Dim FieldListObj As ListClass
    ''' <summary>
    ''' detailType is the chosen troop type index and detailField the chosen value number as
    ''' FieldName numbers them. In both, -1 means none chosen.
    ''' </summary>
    Dim detailType As Integer
    Dim detailField As Integer
    Dim w As Integer
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight
        detailType = -1
        detailField = -1
        ' The first type is chosen at start when any exists. Otherwise the buttons that need a
        ' type are drawn disabled.
        If game.Data.SFTypeCounter > -1 Then detailType = 0
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' The name of value f, "" when there is none: 0-25 plain values, 100+g attack, 200+g defence
    ''' attack, 300+g hit points and 400+g defence hit points against unit group g.
    ''' </summary>
    Private Function FieldName(ByVal f As Integer) As String
        Dim g As Integer
        Dim s As String
        If f >= 100 Then
            ' f Mod 100 is the unit group, e.g. f 312 is hit points against group 12, and the
            ' hundreds pick which of the four arrays is used.
            g = f Mod 100
            ' A group whose name in TempString(400 + g) is missing or empty gives an empty name,
            ' so all four of its values stay out of the list.
            s = game.Data.TempString(400 + g)
            If IsNothing(s) Then Return ""
            If s.Length = 0 Then Return ""
            If f < 200 Then Return "Attack vs " & s
            If f < 300 Then Return "Defence attack vs " & s
            If f < 400 Then Return "Hit points vs " & s
            Return "Defence hit points vs " & s
        End If
        ' Numbers 26 to 99 fall through to the empty name, so View lists only the named values.
        Select Case f
            Case 0 : Return "Name"
            Case 1 : Return "Description"
            Case 2 : Return "Theater"
            Case 3 : Return "Unit group"
            Case 4 : Return "Move type"
            Case 5 : Return "Power points"
            Case 6 : Return "Weight"
            Case 7 : Return "Carry capacity"
            Case 8 : Return "Staff points"
            Case 9 : Return "Basic supply need"
            Case 10 : Return "Supply for attack"
            Case 11 : Return "Fuel for move"
            Case 12 : Return "Attacks"
            Case 13 : Return "Initiative"
            Case 14 : Return "Defence initiative"
            Case 15 : Return "Recon points"
            Case 16 : Return "Hide points"
            Case 17 : Return "Ranged range"
            Case 18 : Return "Anti-air range"
            Case 19 : Return "Kill percent"
            Case 20 : Return "Retreat percent"
            Case 21 : Return "Upgrades to"
            Case 22 : Return "Upgrade cost"
            Case 23 : Return "Reinforcement type"
            Case 24 : Return "Engineering points"
            Case 25 : Return "Hidden in lists (1 yes)"
        End Select
        Return ""
    End Function

    Private Function FieldValue(ByVal t As Integer, ByVal f As Integer) As String
        ' The ranges are tested from the highest down, so each test catches f from its base up,
        ' e.g. f 250 reads AttackPowerDef(50).
        If f >= 400 Then Return Trim(Str(game.Data.SFTypeObj(t).HitPointsDef(f Mod 100)))
        If f >= 300 Then Return Trim(Str(game.Data.SFTypeObj(t).HitPoints(f Mod 100)))
        If f >= 200 Then Return Trim(Str(game.Data.SFTypeObj(t).AttackPowerDef(f Mod 100)))
        If f >= 100 Then Return Trim(Str(game.Data.SFTypeObj(t).AttackPower(f Mod 100)))
        With game.Data.SFTypeObj(t)
            Select Case f
                Case 0 : Return .Name
                Case 1 : Return .Description
                Case 2 : Return Trim(Str(.Theater))
                Case 3 : Return Trim(Str(.UnitGroup))
                Case 4 : Return Trim(Str(.MoveType))
                Case 5 : Return Trim(Str(.PowerPts))
                Case 6 : Return Trim(Str(.Weight))
                Case 7 : Return Trim(Str(.CarryCap))
                Case 8 : Return Trim(Str(.StaffPts))
                Case 9 : Return Trim(Str(.BasicSupplyNeed))
                Case 10 : Return Trim(Str(.SupplyForAttack))
                Case 11 : Return Trim(Str(.FuelForMove))
                Case 12 : Return Trim(Str(.Attacks))
                Case 13 : Return Trim(Str(.Initiative))
                Case 14 : Return Trim(Str(.InitiativeDef))
                Case 15 : Return Trim(Str(.ReconPts))
                Case 16 : Return Trim(Str(.HidePts))
                Case 17 : Return Trim(Str(.ArtRange))
                Case 18 : Return Trim(Str(.AARange))
                Case 19 : Return Trim(Str(.KillPercent))
                Case 20 : Return Trim(Str(.RetreatPercent))
                Case 21 : Return Trim(Str(.UpgradeToo))
                Case 22 : Return Trim(Str(.UpgradeCost))
                Case 23 : Return Trim(Str(.ReinforcementType))
                Case 24 : Return Trim(Str(.EP))
                Case 25
                    ' The flag is shown as 1 or 0, the numbers SetField reads back.
                    If .DontShowInList Then Return "1"
                    Return "0"
            End Select
        End With
        Return ""
    End Function

    Private Sub SetField(ByVal t As Integer, ByVal f As Integer, ByVal s As String)
        Dim v As Integer
        ' Val gives 0 for text without a leading number. Only Name and Description use the raw
        ' text.
        v = CInt(Val(s))
        ' The four group arrays are set without any check and return before the plain fields, in
        ' the same order as FieldValue.
        If f >= 400 Then
            game.Data.SFTypeObj(t).HitPointsDef(f Mod 100) = v
            Exit Sub
        End If
        If f >= 300 Then
            game.Data.SFTypeObj(t).HitPoints(f Mod 100) = v
            Exit Sub
        End If
        If f >= 200 Then
            game.Data.SFTypeObj(t).AttackPowerDef(f Mod 100) = v
            Exit Sub
        End If
        If f >= 100 Then
            game.Data.SFTypeObj(t).AttackPower(f Mod 100) = v
            Exit Sub
        End If
        With game.Data.SFTypeObj(t)
            Select Case f
                Case 0 : .Name = s
                Case 1 : .Description = s
                Case 2 : .Theater = v
                Case 3 : .UnitGroup = v
                Case 4 : .MoveType = v
                Case 5 : .PowerPts = v
                Case 6 : .Weight = v
                Case 7 : .CarryCap = v
                Case 8 : .StaffPts = v
                Case 9 : .BasicSupplyNeed = v
                Case 10 : .SupplyForAttack = v
                Case 11 : .FuelForMove = v
                Case 12 : .Attacks = v
                Case 13 : .Initiative = v
                Case 14 : .InitiativeDef = v
                Case 15 : .ReconPts = v
                Case 16 : .HidePts = v
                Case 17 : .ArtRange = v
                Case 18 : .AARange = v
                Case 19 : .KillPercent = v
                Case 20 : .RetreatPercent = v
                Case 21
                    ' Upgrades to accepts -1 to SFTypeCounter only, and any other number keeps the
                    ' old value.
                    If v >= -1 And v <= game.Data.SFTypeCounter Then .UpgradeToo = v
                Case 22 : .UpgradeCost = v
                Case 23 : .ReinforcementType = v
                Case 24 : .EP = v
                ' Only exactly 1 sets the flag. Any other number, 0 or 2 alike, clears it.
                Case 25 : .DontShowInList = (v = 1)
            End Select
        End With
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim f As Integer
        Dim sel As Integer
        Dim rows As Integer
        Dim s As String

        RemoveAllSubParts()
        ' After a removal the choice may lie past the end, so it is clamped to SFTypeCounter,
        ' which is -1 when no type is left.
        If detailType > game.Data.SFTypeCounter Then detailType = game.Data.SFTypeCounter
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        DrawTextColouredBradatro(g, "Troop Type Editor", game.BradatroFont2, 20, 12, Color.White, True)
        DrawTextColouredBradatro(g, "_", game.BradatroFont3, w - 45, 2, Color.White)
        DrawTextColouredBradatro(g, "X", game.BradatroFont3, w - 21, 4, Color.White)
        ' The chosen type's name heads the value list. With no type it is left out, and so is the
        ' value list.
        If detailType > -1 Then DrawTextColouredBradatro(g, game.Data.SFTypeObj(detailType).Name, game.BradatroFont3, 380, 52, Color.White)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        TypeListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.SFTypeCounter
            TypeListObj.add(Trim(Str(i)) & ". " & game.Data.SFTypeObj(i).Name, i)
            ' ListCount is read here as the index of the last item, as the loop over FieldListObj
            ' below shows, so sel is the position of the type just added.
            If i = detailType Then sel = TypeListObj.ListCount
        Next i
        FieldListObj = New ListClass
        If detailType > -1 Then
            ' Every number 0 to 499 is tried and only named ones are listed, each with the chosen
            ' type's current value as extra text.
            For f = 0 To 499
                s = FieldName(f)
                If s.Length > 0 Then
                    FieldListObj.add(s, f, FieldValue(detailType, f))
                End If
            Next f
        End If
        ' Rows fit 16-pixel lines into the height: h 768 gives Int(628 / 16) - 1 = 38 rows, and
        ' lists (38 + 1) * 16 = 624 pixels high.
        rows = Int((h - 140) / 16) - 1
        typeListId = AddSubPart(New ListSubPartClass(TypeListObj, rows, 340, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 20, 80), 20, 80, 340, (rows + 1) * 16)
        sel = -1
        ' The chosen value is found again by its number, not its position, and stays unselected
        ' when the new list lacks it.
        For i = 0 To FieldListObj.ListCount
            If FieldListObj.ListData(i) = detailField Then sel = i
        Next i
        ' The value list spans from x 380 to 220 pixels before the right edge, leaving room for
        ' the buttons at w - 200.
        fieldListId = AddSubPart(New ListSubPartClass(FieldListObj, rows, w - 600, sel, game, False, "", True, True, 0, False, 300, False, OwnBitmap, 380, 80), 380, 80, w - 600, (rows + 1) * 16)
        ' Each button that needs a choice is drawn disabled under the same condition that
        ' HandleMouseClick checks again before acting.
        editId = AddSubPart(New TextButtonPartClass("Change Value", 180, "Change the chosen value.", OwnBitmap, w - 200, 80, detailType = -1 Or detailField = -1, False, 32, 13, game.BradatroFont4), w - 200, 80, 180, 32, 1)
        addId = AddSubPart(New TextButtonPartClass("Add Type", 180, "", OwnBitmap, w - 200, 130, False, False, 32, 13, game.BradatroFont4), w - 200, 130, 180, 32, 1)
        copyId = AddSubPart(New TextButtonPartClass("Copy Type", 180, "", OwnBitmap, w - 200, 170, detailType = -1, False, 32, 13, game.BradatroFont4), w - 200, 170, 180, 32, 1)
        removeId = AddSubPart(New TextButtonPartClass("Remove Type", 180, "", OwnBitmap, w - 200, 210, detailType = -1, False, 32, 13, game.BradatroFont4), w - 200, 210, 180, 32, 1)
        ' The figurines are drawn from the dynamic graphics list of RuleVar(728), which only product 6
        ' data caches (Data.CheckDynamicGfxCache).
        gfxId = AddSubPart(New TextButtonPartClass("Figurines", 180, "Compose the chosen type's figurines.", OwnBitmap, w - 200, 250, detailType = -1 Or game.Data.Product <> 6 Or game.Data.RuleVar(728) < 1, False, 32, 13, game.BradatroFont4), w - 200, 250, 180, 32, 1)
        ' Editor is never disabled, so the editor can be reached even with no troop types.
        editorId = AddSubPart(New TextButtonPartClass("Editor", 180, "Back to the editor.", OwnBitmap, w - 200, h - 52, False, False, 32, 13, game.BradatroFont4), w - 200, h - 52, 180, 32, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim s As String
        Dim f2 As Form2

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case typeListId
                        ' The click is passed relative to the list and returns the item data, the
                        ' type index. A result below 0 leaves the choice unchanged.
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailType = nr
                            View()
                        End If
                    Case fieldListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            ' Choosing a value only selects it. It is changed through the Change
                            ' Value button.
                            detailField = nr
                            View()
                        End If
                    Case editId
                        If detailType = -1 Or detailField = -1 Then Return wr
                        ' Description, value 1, goes to the long-text editor Form2 instead of an
                        ' input box, and this window is not redrawn here.
                        If detailField = 1 Then
                            f2 = New Form2(game.FormRef)
                            f2.Initialize(game.Data, 1, detailType)
                            Return wr
                        End If
                        ' The input box opens on the current value, and an empty answer, as from
                        ' cancel, changes nothing.
                        s = InputBox(FieldName(detailField) & ":", , FieldValue(detailType, detailField))
                        If Len(s) > 0 Then
                            SetField(detailType, detailField, s)
                            View()
                        End If
                    Case addId
                        ' AddSFType appends, so the new type is at SFTypeCounter and becomes the
                        ' chosen one.
                        game.Data.AddSFType()
                        detailType = game.Data.SFTypeCounter
                        game.Data.SFTypeObj(detailType).Name = "New troop type"
                        View()
                    Case copyId
                        If detailType = -1 Then Return wr
                        ' The source index is kept because the added slot is then overwritten with
                        ' a clone of the source, named e.g. Rifles copy, and its sprites are
                        ' loaded.
                        nr = detailType
                        game.Data.AddSFType()
                        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(nr).Clone
                        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = game.Data.SFTypeObj(nr).Name & " copy"
                        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()
                        detailType = game.Data.SFTypeCounter
                        View()
                    Case removeId
                        If detailType = -1 Then Return wr
                        ' Nothing is removed unless the message box is answered Yes.
                        If MsgBox("Remove " & game.Data.SFTypeObj(detailType).Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            game.Data.RemoveSFType(detailType)
                            ' The choice is clamped to the new SFTypeCounter so it never points
                            ' past the last type.
                            If detailType > game.Data.SFTypeCounter Then detailType = game.Data.SFTypeCounter
                            View()
                        End If
                    Case gfxId
                        ' The same condition that disables the button is checked again here.
                        If detailType = -1 Or game.Data.Product <> 6 Or game.Data.RuleVar(728) < 1 Then Return wr
                        ' The chosen type reaches the pop-up through EditObj.TempSFType, set
                        ' before the command is returned.
                        game.EditObj.TempSFType = detailType
                        game.EditObj.PopupValue = 52
                        ' The pop-up then refreshes the screen below when it closes, and no map's callback runs.
                        game.EditObj.MyDelegate = Nothing
                        game.EditObj.MyDelegateMap = Nothing
                        wr.AddCommand(5, 14)
                    Case editorId
                        ' SimpleEditWindow is set before the three commands, which go back to the
                        ' caller in this order.
                        game.EditObj.SimpleEditWindow = 95
                        wr.AddCommand(1, 4)
                        wr.AddCommand(2, 94)
                        wr.AddCommand(2, 95)
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
