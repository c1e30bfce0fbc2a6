''' <summary>
''' Windows reached from the program's own screens: the credits from the start menu, the figurine
''' editor from the troop type editor, the blueprint designer from the model designer and the
''' political overview from the management screen. Form1 takes the clicks and opens and closes
''' the pop-up screen (14) as it does in play.
''' </summary>
Public Class ReachTests
    Implements IDisposable

    Private g As GameClass = TestGame.MakeGame()
    Private f As Form1 = g.FormRef

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Clicks through Form1 the centre of mouse region d of screen s.
    ''' </summary>
    Private Sub ClickRegion(ByVal s As ScreenClass, ByVal d As Integer)
        Dim i As Integer
        For i = 0 To s.MouseCounter
            If s.MouseData(i) = d Then StartTests.MouseDown(f, s.MouseRect(i).X + CInt(s.MouseRect(i).Width / 2), s.MouseRect(i).Y + CInt(s.MouseRect(i).Height / 2))
        Next
    End Sub

    ''' <summary>
    ''' Clicks through Form1 the centre of the button with tooltip tip of window nr of the screen shown.
    ''' </summary>
    Private Sub ClickButton(ByVal nr As Integer, ByVal tip As String)
        Dim w As WindowClass = f.Screeny.WindowList(nr)
        Dim i As Integer
        For i = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is TextButtonPartClass AndAlso w.SubPartList(i).Descript = tip Then
                StartTests.MouseDown(f, f.Screeny.WindowX(nr) + w.SubPartX(i) + CInt(w.SubPartW(i) / 2), f.Screeny.WindowY(nr) + w.SubPartY(i) + CInt(w.SubPartH(i) / 2))
                Exit Sub
            End If
        Next
        Throw New Exception("no button " & tip)
    End Sub

    <Fact>
    Public Sub CreditsOpenFromTheStartMenuAndTheirOkLeadsBackToIt()
        Dim menu As FirstScreenClass2
        StartTests.StartedForm(f)
        g.EditObj.ShowInitialMenu = True
        menu = New FirstScreenClass2(g, f, True)
        f.Screeny = menu
        ClickRegion(menu, 1003)
        Assert.IsType(Of ATCreditsInfoWindowClass)(f.Screeny.WindowList(0))
        ClickButton(0, "Click to return to main screen. [ESC]")
        Assert.Same(menu, f.Screeny)
        Assert.True(menu.HasOwnBitmap)
    End Sub
End Class
