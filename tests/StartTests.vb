Public Class StartTests

    <Fact>
    Public Sub GameBehindTheLicenceCheckHasItsParts()
        Dim g As GameClass = TestGame.MakeGame()
        Assert.NotNull(g.Data)
        Assert.NotNull(g.EditObj)
        Assert.NotNull(g.HandyFunctionsObj)
        Assert.NotNull(g.EventRelatedObj)
        Assert.NotNull(g.ProcessingObj)
        Assert.Same(g, DrawMod.TGame)
    End Sub

End Class
