''' <summary>
''' The historical unit editor (SimpleHisScreenClass, screen 19, the whole screen): the historical
''' units that are not pool officers (Data.HistoricalUnitObj with Pool off) on the left, the chosen
''' one's values on the right. A value is chosen and changed (asked for with an input box, the
''' description in the long-text editor, Form2); units are added (Data.AddHistoricalUnit) and
''' removed (Data.RemoveHistoricalUnit). Editor puts the simple editor's bar (94) and dashboard (95)
''' in place of this window.
''' </summary>
Public Class SimpleHisWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids from AddSubPart, renewed on every View; HandleMouseClick matches SubPartID against them.
    ''' </summary>
    Dim hisListId As Integer
    Dim fieldListId As Integer
    Dim editId As Integer
    Dim addId As Integer
    Dim removeId As Integer
    Dim editorId As Integer
    Dim HisListObj As ListClass
    Dim FieldListObj As ListClass
    ''' <summary>
    ''' detailHis is an index into HistoricalUnitObj. detailField is a field code from FieldName,
    ''' not a list position. Both are -1 when nothing is chosen.
    ''' </summary>
    Dim detailHis As Integer
    Dim detailField As Integer
    Dim w As Integer
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass)
        ' Uses the whole screen, with no height taken off.
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight
        detailHis = -1
        detailField = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' True for the historical units this editor shows.
    ''' </summary>
    Protected Overridable Function Shown(ByVal his As Integer) As Boolean
        ' Out-of-range numbers, -1 included, are never shown. View relies on this to drop a stale
        ' selection.
        If his < 0 Or his > game.Data.HistoricalUnitCounter Then Return False
        Return Not game.Data.HistoricalUnitObj(his).Pool
    End Function

    Protected Overridable Function ListName(ByVal his As Integer) As String
        ' Unit 3 named "X" is listed as "3. X".
        Return Trim(Str(his)) & ". " & game.Data.HistoricalUnitObj(his).Name
    End Function

    Protected Overridable Function FieldName(ByVal f As Integer) As String
        ' A code without a name returns an empty string. View skips such codes, so the field list
        ' holds only named codes.
        Select Case f
            Case 0 : Return "Name"
            Case 1 : Return "Description"
            Case 2 : Return "Type"
            Case 3 : Return "People"
            Case 4 : Return "Counter text"
            Case 5 : Return "Commander"
            Case 6 : Return "Commander picture file"
            Case 7 : Return "Experience"
            Case 8 : Return "Morale modifier"
            Case 9 : Return "Combat modifier"
            Case 10 : Return "Staff size"
            Case 11 : Return "Start size"
            Case 12 : Return "Political points"
            Case 13 : Return "No split (1 yes)"
            Case 14 : Return "Model (1 yes)"
            Case 15 : Return "Battlegroup"
        End Select
        Return ""
    End Function

    Protected Overridable Function FieldValue(ByVal his As Integer, ByVal f As Integer) As String
        With game.Data.HistoricalUnitObj(his)
            Select Case f
                Case 0 : Return .Name
                Case 1 : Return .Descript
                Case 2 : Return Trim(Str(.Type))
                Case 3
                    ' A valid people index shows its number and name. Any other value, such as -1,
                    ' shows only the number.
                    If .People > -1 And .People <= game.Data.PeopleCounter Then Return Trim(Str(.People)) & " " & game.Data.PeopleObj(.People).Name
                    Return Trim(Str(.People))
                Case 4 : Return .CounterString
                Case 5 : Return .CommanderName
                Case 6 : Return .CommanderFileName
                Case 7 : Return Trim(Str(.Xp))
                Case 8 : Return Trim(Str(.MoraleMod))
                Case 9 : Return Trim(Str(.CombatMod))
                Case 10 : Return Trim(Str(.StaffSize))
                Case 11 : Return Trim(Str(.StartSize))
                Case 12 : Return Trim(Str(.PP))
                Case 13
                    ' Booleans show as "1" or "0", the same form SetField reads back.
                    If .NoSplit Then Return "1"
                    Return "0"
                Case 14
                    If .Model Then Return "1"
                    Return "0"
                Case 15 : Return Trim(Str(.BattleGroup))
            End Select
        End With
        Return ""
    End Function

    Protected Overridable Sub SetField(ByVal his As Integer, ByVal f As Integer, ByVal s As String)
        Dim v As Integer
        ' Parsed once for all codes. Non-numeric text gives 0, and text fields use s itself.
        v = CInt(Val(s))
        With game.Data.HistoricalUnitObj(his)
            Select Case f
                Case 0 : .Name = s
                Case 1 : .Descript = s
                Case 2 : .Type = v
                Case 3
                    ' People outside -1 to PeopleCounter is ignored, so the value stays as it was.
                    If v >= -1 And v <= game.Data.PeopleCounter Then .People = v
                Case 4 : .CounterString = s
                Case 5 : .CommanderName = s
                Case 6 : .CommanderFileName = s
                Case 7 : .Xp = v
                Case 8 : .MoraleMod = v
                Case 9 : .CombatMod = v
                Case 10 : .StaffSize = v
                Case 11 : .StartSize = v
                Case 12 : .PP = v
                ' Only 1 turns the flag on; 2, 0 or text all turn it off.
                Case 13 : .NoSplit = (v = 1)
                Case 14 : .Model = (v = 1)
                Case 15 : .BattleGroup = v
            End Select
        End With
    End Sub

    ''' <summary>
    ''' The editor's title.
    ''' </summary>
    Protected Overridable Function Title() As String
        Return "Historical Unit Editor"
    End Function

    ''' <summary>
    ''' Gives the historical unit Add has just made its first values.
    ''' </summary>
    Protected Overridable Sub SetNew(ByVal his As Integer)
        game.Data.HistoricalUnitObj(his).Name = "New historical unit"
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim f As Integer
        Dim sel As Integer
        Dim rows As Integer
        Dim s As String

        RemoveAllSubParts()
        ' Drops a selection that was removed or that the Shown rule no longer accepts.
        If Not Shown(detailHis) Then detailHis = -1
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        DrawTextColouredBradatro(g, Title(), game.BradatroFont2, 20, 12, Color.White, True)
        DrawTextColouredBradatro(g, "_", game.BradatroFont3, w - 45, 2, Color.White)
        DrawTextColouredBradatro(g, "X", game.BradatroFont3, w - 21, 4, Color.White)
        ' Heads the value list with the chosen unit's list name.
        If detailHis > -1 Then DrawTextColouredBradatro(g, ListName(detailHis), game.BradatroFont3, 380, 52, Color.White)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        HisListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.HistoricalUnitCounter
            If Shown(i) Then
                HisListObj.add(ListName(i), i)
                ' Read right after the add, ListCount marks the entry just added, the same way the
                ' field loop below uses it as the last index.
                If i = detailHis Then sel = HisListObj.ListCount
            End If
        Next i
        FieldListObj = New ListClass
        If detailHis > -1 Then
            ' Tries codes 0 to 20, so an override of FieldName can add codes up to 20 without
            ' touching View.
            For f = 0 To 20
                s = FieldName(f)
                If s.Length > 0 Then FieldListObj.add(s, f, FieldValue(detailHis, f))
            Next f
        End If
        ' With h = 768: Int(628 / 16) - 1 = 38 rows, a list 624 high ending at 704. That is clear
        ' of the Editor button at h - 52 = 716.
        rows = Int((h - 140) / 16) - 1
        hisListId = AddSubPart(New ListSubPartClass(HisListObj, rows, 340, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 20, 80), 20, 80, 340, (rows + 1) * 16)
        sel = -1
        For i = 0 To FieldListObj.ListCount
            ' Finds the list position of the chosen code, since positions and codes differ once a
            ' code is skipped.
            If FieldListObj.ListData(i) = detailField Then sel = i
        Next i
        ' Starts at 380 and ends at w - 220, leaving a 20-pixel gap before the buttons at w - 200.
        fieldListId = AddSubPart(New ListSubPartClass(FieldListObj, rows, w - 600, sel, game, False, "", True, True, 0, False, 300, False, OwnBitmap, 380, 80), 380, 80, w - 600, (rows + 1) * 16)
        editId = AddSubPart(New TextButtonPartClass("Change Value", 180, "Change the chosen value.", OwnBitmap, w - 200, 80, detailHis = -1 Or detailField = -1, False, 32, 13, game.BradatroFont4), w - 200, 80, 180, 32, 1)
        addId = AddSubPart(New TextButtonPartClass("Add", 180, "", OwnBitmap, w - 200, 130, False, False, 32, 13, game.BradatroFont4), w - 200, 130, 180, 32, 1)
        removeId = AddSubPart(New TextButtonPartClass("Remove", 180, "", OwnBitmap, w - 200, 170, detailHis = -1, False, 32, 13, game.BradatroFont4), w - 200, 170, 180, 32, 1)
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
                    Case hisListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailHis = nr
                            View()
                        End If
                    Case fieldListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailField = nr
                            View()
                        End If
                    Case editId
                        If detailHis = -1 Or detailField = -1 Then Return wr
                        ' The description goes to Form2 instead of an input box. The method
                        ' returns without View, so the list shows the old text until the next
                        ' refresh.
                        If detailField = 1 Then
                            f2 = New Form2(game.FormRef)
                            f2.Initialize(game.Data, 6, detailHis)
                            Return wr
                        End If
                        ' Offers the current value. An empty answer, which Cancel also gives,
                        ' leaves the field unchanged.
                        s = InputBox(FieldName(detailField) & ":", , FieldValue(detailHis, detailField))
                        If Len(s) > 0 Then
                            SetField(detailHis, detailField, s)
                            View()
                        End If
                    Case addId
                        game.Data.AddHistoricalUnit()
                        ' Takes the highest index as the new unit and lets SetNew give it its
                        ' first values before the lists are rebuilt.
                        detailHis = game.Data.HistoricalUnitCounter
                        SetNew(detailHis)
                        View()
                    Case removeId
                        If detailHis = -1 Then Return wr
                        If MsgBox("Remove " & ListName(detailHis) & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            game.Data.RemoveHistoricalUnit(detailHis)
                            ' The removed index may now name another unit, so the selection is
                            ' cleared.
                            detailHis = -1
                            View()
                        End If
                    Case editorId
                        ' Command (1, 4) goes first, then 94 and 95 are added. The bar and
                        ' dashboard take this window's place in that order.
                        game.EditObj.SimpleEditWindow = 95
                        wr.AddCommand(1, 4)
                        wr.AddCommand(2, 94)
                        wr.AddCommand(2, 95)
                End Select
                ' Every hit ends here. Unlike the other two windows, a list click that finds no
                ' entry is not redrawn.
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
