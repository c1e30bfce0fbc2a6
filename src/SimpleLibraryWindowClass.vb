''' <summary>
''' The libraries of the scenario (simple editor, code 96): Data.LibraryObj with name, version,
''' creator and information. A library is added (Data.AddLibrary), removed (Data.RemoveLibrary,
''' which unlinks what came from it) and its values are changed with an input box.
''' </summary>
Public Class SimpleLibraryWindowClass
    Inherits WindowClass

    Dim listId As Integer
    Dim addId As Integer
    Dim removeId As Integer
    Dim nameId As Integer
    Dim versionId As Integer
    Dim creatorId As Integer
    Dim infoId As Integer
    Dim ListObj As ListClass
    ''' <summary>
    ''' Index into game.Data.LibraryObj of the library shown on the right, or -1 when none is
    ''' selected. While it is -1, the Remove button and the four edit buttons are built with
    ''' detailLib = -1 as their seventh argument, where Add always gets False.
    ''' </summary>
    Dim detailLib As Integer
    ''' <summary>
    ''' The window size is kept because View rebuilds the whole background and every control from it
    ''' on each redraw.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - 50)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight - 50
        detailLib = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim rows As Integer
        Dim s As String

        RemoveAllSubParts()
        ' LibraryCounter is the last used index. If the list has shrunk below the selection, the
        ' selection is dropped before any LibraryObj lookup uses it.
        If detailLib > game.Data.LibraryCounter Then detailLib = -1
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        DrawTextColouredBradatro(g, "Libraries", game.BradatroFont1, 30, 20, Color.White, True)
        If detailLib > -1 Then
            DrawTextColouredBradatro(g, game.Data.LibraryObj(detailLib).name, game.BradatroFont2, 420, 70, Color.White, True)
            s = game.Data.LibraryObj(detailLib).creator
            ' A library without a creator is shown as "Version n, by " with nothing after it.
            If IsNothing(s) Then s = ""
            DrawTextColouredBradatro(g, "Version " & Trim(Str(game.Data.LibraryObj(detailLib).version)) & ", by " & s, game.BradatroFont4, 420, 104, Color.LightGray)
            s = game.Data.LibraryObj(detailLib).information
            ' The text starts at x 420 and is w - 660 wide, so it ends at w - 240. That is 30
            ' pixels left of the button column at w - 210.
            If Not IsNothing(s) Then DrawTextColouredConsoleMultiline(g, s, game.BradatroFont4, 420, 130, Color.White, w - 660, h - 150, False)
        End If
        ' The copy is taken before any sub part is added, so BackBitmap holds only the drawn
        ' background.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ListObj = New ListClass
        sel = -1
        ' The loop runs up to LibraryCounter inclusive. Each row's second value is the library
        ' index, and HandleMouseClick takes the list's click result as that index.
        For i = 0 To game.Data.LibraryCounter
            ListObj.add(game.Data.LibraryObj(i).name, i, Trim(Str(game.Data.LibraryObj(i).version)))
            If i = detailLib Then sel = i
        Next i
        ' Rows are 16 pixels tall and 110 pixels are reserved. For h = 718 this gives Int(608 /
        ' 16) - 1 = 37, and the part height (37 + 1) * 16 = 608.
        rows = Int((h - 110) / 16) - 1
        listId = AddSubPart(New ListSubPartClass(ListObj, rows, 370, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 30, 70), 30, 70, 370, (rows + 1) * 16)
        addId = AddSubPart(New TextButtonPartClass("Add", 180, "", OwnBitmap, w - 210, 30, False, False, 32, 13, game.BradatroFont4), w - 210, 30, 180, 32, 1)
        removeId = AddSubPart(New TextButtonPartClass("Remove", 180, "", OwnBitmap, w - 210, 70, detailLib = -1, False, 32, 13, game.BradatroFont4), w - 210, 70, 180, 32, 1)
        nameId = AddSubPart(New TextButtonPartClass("Name", 180, "", OwnBitmap, w - 210, 120, detailLib = -1, False, 32, 13, game.BradatroFont4), w - 210, 120, 180, 32, 1)
        versionId = AddSubPart(New TextButtonPartClass("Version", 180, "", OwnBitmap, w - 210, 160, detailLib = -1, False, 32, 13, game.BradatroFont4), w - 210, 160, 180, 32, 1)
        creatorId = AddSubPart(New TextButtonPartClass("Creator", 180, "", OwnBitmap, w - 210, 200, detailLib = -1, False, 32, 13, game.BradatroFont4), w - 210, 200, 180, 32, 1)
        infoId = AddSubPart(New TextButtonPartClass("Information", 180, "", OwnBitmap, w - 210, 240, detailLib = -1, False, 32, 13, game.BradatroFont4), w - 210, 240, 180, 32, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim s As String

        ' The comparisons are strict, so a click exactly on a part's border pixel hits nothing.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                If SubPartID(i) = listId Then
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                    SubPartFlag(i) = True
                    ' A result of -1 keeps the old selection and skips the redraw.
                    If nr > -1 Then
                        detailLib = nr
                        View()
                    End If
                    Return wr
                End If
                If SubPartID(i) = addId Then
                    game.Data.AddLibrary()
                    ' The new library is taken to be at LibraryCounter, so it becomes the
                    ' selection and gets a default name.
                    detailLib = game.Data.LibraryCounter
                    game.Data.LibraryObj(detailLib).name = "New library"
                    View()
                    Return wr
                End If
                ' This check does not depend on the buttons' disabled state: without a selection,
                ' every button except Add does nothing.
                If detailLib = -1 Then Return wr
                Select Case SubPartID(i)
                    Case removeId
                        If MsgBox("Remove library " & game.Data.LibraryObj(detailLib).name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            game.Data.RemoveLibrary(detailLib)
                            ' The old index no longer names the removed library, so the selection
                            ' is cleared instead of kept.
                            detailLib = -1
                        End If
                    Case nameId
                        s = InputBox("Name:", , game.Data.LibraryObj(detailLib).name)
                        ' An empty answer, which includes a cancelled input box, leaves the field
                        ' unchanged. A field can therefore never be set to empty here.
                        If Len(s) > 0 Then game.Data.LibraryObj(detailLib).name = s
                    Case versionId
                        s = InputBox("Version:", , Trim(Str(game.Data.LibraryObj(detailLib).version)))
                        ' Val reads only the leading number, so "3b" gives 3 and "abc" gives 0.
                        ' CInt rounds, so "2.6" becomes 3.
                        If Len(s) > 0 Then game.Data.LibraryObj(detailLib).version = CInt(Val(s))
                    Case creatorId
                        s = InputBox("Creator:", , game.Data.LibraryObj(detailLib).creator)
                        If Len(s) > 0 Then game.Data.LibraryObj(detailLib).creator = s
                    Case infoId
                        s = InputBox("Information:", , game.Data.LibraryObj(detailLib).information)
                        If Len(s) > 0 Then game.Data.LibraryObj(detailLib).information = s
                End Select
                ' Every path that reaches this line redraws, so the list row and the detail text
                ' show the changed values.
                View()
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
