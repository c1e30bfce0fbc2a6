''' <summary>
''' The dashboard of the simple editor (below the options bar): the scenario's name, designer,
''' description, round and turn, and how much it holds (maps, regimes, units, locations, troop
''' types, historical units, events, tables and libraries). Name and designer are changed with an
''' input box, the description in the long-text editor (Form2).
''' </summary>
Public Class SimpleEditDashboardWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' These hold the ids that AddSubPart returned for the three buttons. View rebuilds the buttons
    ''' on every call, so HandleMouseClick matches against the ids from the latest View.
    ''' </summary>
    Dim nameId As Integer
    Dim designerId As Integer
    Dim descId As Integer
    ''' <summary>
    ''' Window size: the full screen width and the screen height less 50, the same size given to the
    ''' base constructor.
    ''' </summary>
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
        Dim y As Integer
        Dim s As String

        ' Old sub-parts are removed first so that repeated View calls, after each click and on
        ' DoRefresh, don't stack duplicate buttons.
        RemoveAllSubParts()
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        s = game.Data.Name
        If IsNothing(s) Then s = ""
        ' A name that is Nothing or empty shows the placeholder.
        If s.Length = 0 Then s = "Unnamed scenario"
        DrawTextColouredBradatro(g, s, game.BradatroFont1, 30, 20, Color.White, True)
        y = 70
        s = game.Data.Designer
        If IsNothing(s) Then s = ""
        DrawTextColouredBradatro(g, "Designer: " & s, game.BradatroFont3, 30, y, Color.LightGray)
        y = y + 30
        ' Str puts a leading space before non-negative numbers and Trim removes it. For example,
        ' Str(3) gives " 3", so the line reads "Round 3".
        DrawTextColouredBradatro(g, "Round " & Trim(Str(game.Data.Round)) & ", turn of regime " & Trim(Str(game.Data.Turn)), game.BradatroFont3, 30, y, Color.LightGray)
        y = y + 40
        ' MapCounter is the highest map index, so -1 means there are no maps, and this line, which
        ' reads MapObj(0), is skipped. Each count below adds 1 for the same reason: RegimeCounter
        ' 4 shows "Regimes: 5".
        If game.Data.MapCounter > -1 Then
            DrawTextColouredBradatro(g, "Maps: " & Trim(Str(game.Data.MapCounter + 1)) & " (first " & Trim(Str(game.Data.MapObj(0).MapWidth + 1)) & " x " & Trim(Str(game.Data.MapObj(0).MapHeight + 1)) & ")", game.BradatroFont4, 30, y, Color.White)
            y = y + 20
        End If
        DrawTextColouredBradatro(g, "Regimes: " & Trim(Str(game.Data.RegimeCounter + 1)), game.BradatroFont4, 30, y, Color.White)
        y = y + 20
        DrawTextColouredBradatro(g, "Units: " & Trim(Str(game.Data.UnitCounter + 1)), game.BradatroFont4, 30, y, Color.White)
        y = y + 20
        DrawTextColouredBradatro(g, "Locations: " & Trim(Str(game.Data.LocCounter + 1)), game.BradatroFont4, 30, y, Color.White)
        y = y + 20
        DrawTextColouredBradatro(g, "Troop types: " & Trim(Str(game.Data.SFTypeCounter + 1)), game.BradatroFont4, 30, y, Color.White)
        y = y + 20
        DrawTextColouredBradatro(g, "Historical units: " & Trim(Str(game.Data.HistoricalUnitCounter + 1)), game.BradatroFont4, 30, y, Color.White)
        y = y + 20
        DrawTextColouredBradatro(g, "Events: " & Trim(Str(game.Data.EventCounter + 1)), game.BradatroFont4, 30, y, Color.White)
        y = y + 20
        DrawTextColouredBradatro(g, "Tables: " & Trim(Str(game.Data.StringListCounter + 1)), game.BradatroFont4, 30, y, Color.White)
        y = y + 20
        DrawTextColouredBradatro(g, "Libraries: " & Trim(Str(game.Data.LibraryCounter + 1)), game.BradatroFont4, 30, y, Color.White)
        y = y + 40
        s = game.Data.Description
        ' The description fills the area left of the button column, w - 300 wide, and ends 20
        ' pixels above the bottom. A Nothing description draws nothing.
        If Not IsNothing(s) Then DrawTextColouredConsoleMultiline(g, s, game.BradatroFont4, 30, y, Color.White, w - 300, h - y - 20, False)
        ' BackBitmap is copied from the finished drawing before the buttons are added.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ' The buttons form a column 210 pixels from the right edge, at y 30, 70 and 110, each 180
        ' by 32.
        nameId = AddSubPart(New TextButtonPartClass("Name", 180, "Change the scenario's name.", OwnBitmap, w - 210, 30, False, False, 32, 13, game.BradatroFont4), w - 210, 30, 180, 32, 1)
        designerId = AddSubPart(New TextButtonPartClass("Designer", 180, "Change the designer's name.", OwnBitmap, w - 210, 70, False, False, 32, 13, game.BradatroFont4), w - 210, 70, 180, 32, 1)
        descId = AddSubPart(New TextButtonPartClass("Description", 180, "Change the description.", OwnBitmap, w - 210, 110, False, False, 32, 13, game.BradatroFont4), w - 210, 110, 180, 32, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim s As String
        Dim f2 As Form2

        ' The bounds test is strict, so a click exactly on a button's edge misses it. Only the
        ' first button hit is handled before returning.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case nameId
                        s = InputBox("Name of the scenario:", , game.Data.Name)
                        ' Cancelling InputBox gives an empty string, and an empty answer keeps the
                        ' old value, so the name can't be cleared here.
                        If Len(s) > 0 Then game.Data.Name = s
                    Case designerId
                        s = InputBox("Designer:", , game.Data.Designer)
                        If Len(s) > 0 Then game.Data.Designer = s
                    Case descId
                        f2 = New Form2(game.FormRef)
                        f2.Initialize(game.Data, 2, -1)
                End Select
                ' Redrawing at once makes a changed name or designer appear straight away.
                View()
                Return wr
            End If
        Next i
        ' A click outside every button returns without SetFlag being called.
        Return wr
    End Function
End Class
