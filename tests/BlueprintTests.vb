' Drawing with GDI+ under Mono is not safe from two threads: the window tests share one collection.
<Collection("gfx")>
Public Class BlueprintTests
    Implements IDisposable

    Private g As GameClass = TestGame.MakeGame()

    Public Sub Dispose() Implements IDisposable.Dispose
        g.FormRef.Dispose()
    End Sub

    ' A new string list of SE_Data (library slot 0) with 30 columns.
    Private Function NewList(ByVal libId As Integer) As StringListClass
        Dim c As Integer
        g.Data.AddStringList()
        With g.Data.StringListObj(g.Data.StringListCounter)
            For c = 0 To 29
                .AddCol(.Width, "c" & c)
            Next
            .LibId.libSlot = 0
            .LibId.id = libId
            Return g.Data.StringListObj(g.Data.StringListCounter)
        End With
    End Function

    <Fact>
    Public Sub NewMakesABlueprintOfTheChosenModelTypeAndAFlagSetsItsSlot()
        Dim types, options, blueprints As StringListClass
        Dim w As SpecialWindowClass8
        Dim wr As WindowReturnClass
        Dim reg As String
        g.Data = New DataClass(10, 10, True)
        g.Data.AddLibrary()
        g.Data.LibraryObj(0).name = "SE_Data"
        types = NewList(225)
        options = NewList(232)
        blueprints = NewList(567)
        NewList(169)
        NewList(168)
        g.Data.AddRegime()
        g.Data.Turn = 0
        reg = g.Data.RegimeObj(0).id.ToString
        ' Model type 3 has one slot, of option group 1 (column 4), with two options (value in
        ' column 6).
        types.AddRowWithData("3", "Tank", "", "", "1")
        options.AddRowWithData("1", "", "", "Light Gun", "", "", "4")
        options.AddRowWithData("1", "", "", "Heavy Gun", "", "", "7")
        blueprints.AddRowWithData("5", "3", reg, "Tank Design #1")

        w = New SpecialWindowClass8(g, 1280, 768)
        ' The model type list starts at 20,70 in rows of 16.
        wr = w.HandleMouseClick(30, 78, 1)
        Assert.Equal(3, g.EditObj.se1_blueprintModelTypeID)
        ' New sits under the blueprint list: 34 rows fit in a height of 768, so at 300,629.
        wr = w.HandleMouseClick(400, 640, 1)
        Assert.True(wr.Flag)
        Assert.Equal(1, blueprints.Length)
        Assert.Equal({"6", "3", reg, "Tank Design #2"}, {blueprints.Data(1, 0), blueprints.Data(1, 1), blueprints.Data(1, 2), blueprints.Data(1, 3)})
        Assert.Equal("4", blueprints.Data(1, 15))
        Assert.Equal(6, g.EditObj.se1_blueprintID)
        ' The new blueprint's Choices tab: a flag per option of slot 1 from 580,142, 250 apart.
        w.HandleMouseClick(845, 155, 1)
        Assert.Equal("7", blueprints.Data(1, 15))
        Assert.Equal("", blueprints.Data(0, 15))
    End Sub

End Class
