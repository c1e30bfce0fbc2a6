Imports System.Windows.Forms

''' <summary>
''' The long-text editor (Form2) from the simple editor, and the statistics screen (9) from the
''' classic play screen.
''' </summary>
Public Class EditorAndStatsTests

    ''' <summary>
    ''' The dashboard's Description button opens Form2 on the scenario description (type 2); its OK
    ''' writes the text back and gives the editor back its form.
    ''' </summary>
    <Fact>
    Public Sub DescriptionIsEditedInTheLongTextEditorFromTheSimpleEditor()
        Dim g As GameClass = TestGame.MakeGame()
        Dim f As Form1 = g.FormRef
        Dim f2 As Form2

        g.Data.Description = "Old"
        StartTests.StartedForm(f)
        f.Screeny = New SimpleEditScreenClass(g, f)
        ' Description (w-210,110) on the dashboard at 0,50.
        StartTests.MouseDown(f, g.ScreenWidth - 120, 50 + 125)
        f2 = Application.OpenForms.OfType(Of Form2)().Single()
        Assert.False(f.Enabled)
        Assert.Equal("Old", f2.Controls("TextBox1").Text)
        f2.Controls("TextBox1").Text = "Two moons." & vbCrLf & "One river."
        CType(f2.Controls("Button1"), Button).PerformClick()
        Assert.Equal("Two moons." & vbCrLf & "One river.", g.Data.Description)
        Assert.True(f.Enabled)
        Assert.Empty(Application.OpenForms.OfType(Of Form2)())
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Statistics in the classic play screen's column opens screen 9, whose table has a row per
    ''' regime and round with the figures of that round summed over the types.
    ''' </summary>
    <Fact>
    Public Sub StatisticsScreenShowsEachRoundOfEachRegime()
        Dim g As GameClass = TurnTests.MakeScenario()
        Dim f As Form1 = g.FormRef
        Dim t As ATListClass

        g.Data.RuleVar(839) = 0
        g.Data.AddSFType()
        g.Data.Round = 2
        g.HandyFunctionsObj.RedimStats()
        g.Data.RegimeObj(1).SPresent(0, 1) = 10
        g.Data.RegimeObj(1).SPresent(1, 1) = 5
        g.Data.RegimeObj(1).SProd(0, 1) = 300
        g.Data.RegimeObj(1).SKills(1, 2) = 3
        g.Data.RegimeObj(1).SLoss(0, 2) = 4
        StartTests.StartedForm(f)
        f.Screeny = New PlayScreenClass(g, f)
        ' Statistics (10,278) in the right-hand column at w-220.
        StartTests.MouseDown(f, g.ScreenWidth - 110, 290)
        Assert.IsType(Of StatsScreenClass)(f.Screeny)
        t = CType(f.Screeny.WindowList(1), StatsWindowClass).ListObj
        ' The column names, then rounds 1 and 2 of regime 0 and of regime 1.
        Assert.Equal(4, t.ListCount)
        Assert.Equal(g.Data.RegimeObj(1).Name & ", round 1", t.ListName(3))
        Assert.Equal({"15", "0", "0", "300"}, {t.ListValue(3), t.ListValue2(3), t.ListValue3(3), t.ListValue4(3)})
        Assert.Equal({"0", "3", "4", "0"}, {t.ListValue(4), t.ListValue2(4), t.ListValue3(4), t.ListValue4(4)})
        f.Dispose()
    End Sub

End Class
