''' <summary>
''' The tables of the scenario (simple editor, code 101): the string lists (Data.StringListObj) on
''' the left, the rows of the chosen one (its first columns) in the middle and the cells of the
''' chosen row on the right. A cell is changed with an input box; rows and tables are added and
''' removed (Data.AddStringList, RemoveStringList), a table renamed. A table without columns gets
''' its first when a row is added.
''' </summary>
Public Class SimpleEditTableWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids that AddSubPart hands back in View. HandleMouseClick compares SubPartID against them.
    ''' View takes new ids on every rebuild, so they hold only for the parts now on screen.
    ''' </summary>
    Dim tableListId As Integer
    Dim rowListId As Integer
    Dim cellListId As Integer
    Dim editId As Integer
    Dim addRowId As Integer
    Dim removeRowId As Integer
    Dim addTableId As Integer
    Dim removeTableId As Integer
    Dim renameId As Integer
    ''' <summary>
    ''' Rebuilt from game.Data on each View. Every list entry carries an index as its data, and
    ''' Click returns that index.
    ''' </summary>
    Dim TableListObj As ListClass
    Dim RowListObj As ListClass
    Dim CellListObj As ListClass
    ''' <summary>
    ''' Selection state, where -1 means nothing is chosen. detailTable is an index into
    ''' StringListObj, detailRow a row index and detailCol a column index of that table.
    ''' </summary>
    Dim detailTable As Integer
    Dim detailRow As Integer
    Dim detailCol As Integer
    ''' <summary>
    ''' Window size, kept to lay out the lists and buttons. h is 50 less than the screen height, the
    ''' same size passed to the base class.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - 50)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight - 50
        detailTable = -1
        detailRow = -1
        detailCol = -1
        ' Builds the parts once, so clicks have something to hit before the first refresh.
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        ' Rebuilds everything from game.Data, so changes made elsewhere show up.
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim c As Integer
        Dim rows As Integer
        Dim s As String
        Dim colW As Integer

        ' Drops the old lists and buttons first, otherwise each View would stack new parts over
        ' them.
        RemoveAllSubParts()
        ' Counters are last indices (the loops run 0 To counter), so a selection past the end
        ' falls back to -1. Dropping the table also drops the row.
        If detailTable > game.Data.StringListCounter Then detailTable = -1
        If detailTable = -1 Then detailRow = -1
        If detailTable > -1 Then
            ' Length and Width are the last row and column index. A row or column beyond them
            ' after a removal is cleared.
            If detailRow > game.Data.StringListObj(detailTable).Length Then detailRow = -1
            If detailCol > game.Data.StringListObj(detailTable).Width Then detailCol = -1
        End If
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        DrawTextColouredBradatro(g, "Tables", game.BradatroFont1, 30, 20, Color.White, True)
        If detailTable > -1 Then DrawTextColouredBradatro(g, game.Data.StringListObj(detailTable).Name & " (id " & Trim(Str(game.Data.StringListObj(detailTable).ID)) & ")", game.BradatroFont3, 300, 30, Color.White)
        ' Keeps a copy of the drawn background with its headings before the lists and buttons are
        ' added.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        TableListObj = New ListClass
        ' The data of each entry is the table index, so a click sets detailTable directly.
        For i = 0 To game.Data.StringListCounter
            TableListObj.add(game.Data.StringListObj(i).Name, i)
        Next i
        RowListObj = New ListClass
        CellListObj = New ListClass
        If detailTable > -1 Then
            With game.Data.StringListObj(detailTable)
                For i = 0 To .Length
                    s = ""
                    ' Shows at most the first four columns, 0 to 3. With Width 5 only columns 0 to
                    ' 3 appear; with Width 1, columns 0 and 1.
                    For c = 0 To Math.Min(3, .Width)
                        If c > 0 Then s = s & " | "
                        s = s & .Data(i, c)
                    Next c
                    ' For row 2 with cells "a" and "b" this gives "2: a | b".
                    RowListObj.add(Trim(Str(i)) & ": " & s, i)
                Next i
                If detailRow > -1 Then
                    For c = 0 To .Width
                        ' Each cell shows its column name with its value, and its data is the
                        ' column index.
                        CellListObj.add(.ColumnName(c), c, .Data(detailRow, c))
                    Next c
                End If
            End With
        End If
        ' Number of list rows, counted from 0. With h = 718 it is Int(608 / 16) - 1 = 37, so each
        ' list is (37 + 1) * 16 = 608 pixels high.
        rows = Int((h - 110) / 16) - 1
        ' The two middle lists share what is left after the table list and the button column. The
        ' cell list then ends at 300 + 2 * colW = w - 180, just left of the buttons at w - 150.
        colW = Int((w - 480) / 2)
        tableListId = AddSubPart(New ListSubPartClass(TableListObj, rows, 250, detailTable, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 30, 70), 30, 70, 250, (rows + 1) * 16)
        rowListId = AddSubPart(New ListSubPartClass(RowListObj, rows, colW, detailRow, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 300, 70), 300, 70, colW, (rows + 1) * 16)
        cellListId = AddSubPart(New ListSubPartClass(CellListObj, rows, colW - 20, detailCol, game, False, "", True, True, 0, False, CInt(colW / 2), False, OwnBitmap, 320 + colW, 70), 320 + colW, 70, colW - 20, (rows + 1) * 16)
        ' The flag passed here matches the guard in HandleMouseClick: Change Cell needs both a row
        ' and a column.
        editId = AddSubPart(New TextButtonPartClass("Change Cell", 140, "", OwnBitmap, w - 150, 70, detailRow = -1 Or detailCol = -1, False, 30, 13, game.BradatroFont4), w - 150, 70, 140, 30, 1)
        addRowId = AddSubPart(New TextButtonPartClass("Add Row", 140, "", OwnBitmap, w - 150, 110, detailTable = -1, False, 30, 13, game.BradatroFont4), w - 150, 110, 140, 30, 1)
        removeRowId = AddSubPart(New TextButtonPartClass("Remove Row", 140, "", OwnBitmap, w - 150, 150, detailRow = -1, False, 30, 13, game.BradatroFont4), w - 150, 150, 140, 30, 1)
        addTableId = AddSubPart(New TextButtonPartClass("Add Table", 140, "", OwnBitmap, w - 150, 200, False, False, 30, 13, game.BradatroFont4), w - 150, 200, 140, 30, 1)
        removeTableId = AddSubPart(New TextButtonPartClass("Remove Table", 140, "", OwnBitmap, w - 150, 240, detailTable = -1, False, 30, 13, game.BradatroFont4), w - 150, 240, 140, 30, 1)
        renameId = AddSubPart(New TextButtonPartClass("Rename Table", 140, "", OwnBitmap, w - 150, 280, detailTable = -1, False, 30, 13, game.BradatroFont4), w - 150, 280, 140, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim s As String

        For i = 0 To SubPartCounter
            ' Strict comparisons, so a click exactly on a part's edge hits nothing.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case tableListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailTable = nr
                            detailRow = -1
                            detailCol = -1
                            View()
                        End If
                        ' List and add-table clicks return here and never reach the table-bound
                        ' actions below.
                        Return wr
                    Case rowListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailRow = nr
                            View()
                        End If
                        Return wr
                    Case cellListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then detailCol = nr
                        ' Unlike the other lists, this one redraws even when the click found no
                        ' entry.
                        View()
                        Return wr
                    Case addTableId
                        game.Data.AddStringList()
                        ' Takes the highest index as the new table and opens it with no row
                        ' chosen.
                        detailTable = game.Data.StringListCounter
                        detailRow = -1
                        View()
                        Return wr
                End Select
                ' Every action below works on the chosen table, so without one the click only sets
                ' the flag.
                If detailTable = -1 Then Return wr
                With game.Data.StringListObj(detailTable)
                    Select Case SubPartID(i)
                        Case editId
                            If detailRow = -1 Or detailCol = -1 Then Return wr
                            s = InputBox(.ColumnName(detailCol) & ":", , .Data(detailRow, detailCol))
                            ' InputBox returns an empty string on Cancel, so an empty answer
                            ' leaves the cell as it was. A cell cannot be emptied this way.
                            If Len(s) > 0 Then .SetItem(detailRow, detailCol, s)
                        Case addRowId
                            ' A table without columns has Width -1. It gets column 0, "New Col",
                            ' first, so the new row has a cell.
                            If .Width < 0 Then .AddCol(0, "New Col")
                            .AddRow(.Length)
                            ' Selects the row at the table's new Length, the last index after
                            ' AddRow.
                            detailRow = .Length
                        Case removeRowId
                            If detailRow > -1 Then .RemoveRow(detailRow)
                            ' Cleared even with no row chosen, since a removed row's index may now
                            ' point at another row.
                            detailRow = -1
                        Case renameId
                            s = InputBox("Name of the table:", , .Name)
                            If Len(s) > 0 Then .Name = s
                    End Select
                End With
                ' Handled after the With block. Once the table is gone, detailTable becomes -1 so
                ' the View below does not read it.
                If SubPartID(i) = removeTableId Then
                    If MsgBox("Remove table " & game.Data.StringListObj(detailTable).Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        game.Data.RemoveStringList(detailTable)
                        detailTable = -1
                    End If
                End If
                ' One rebuild for all table-bound actions, so the lists and button flags follow
                ' the change.
                View()
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
