''' <summary>
''' Exercises SimpleList and SimpleListLONG through their public calls: weights adding up per id,
''' sorting by weight both ways, turning weights into percentage shares, seeded weighted picks and
''' cloning. Counter holds the last used index, not the count, so two records read 1 and one record
''' reads 0.
''' </summary>
Public Class SimpleListTests

    <Fact>
    Public Sub AddWeightAddsUpEqualIdsAndSortsByWeight()
        Dim l As New SimpleList
        l.AddWeight(7, 10)
        l.AddWeight(3, 5)
        l.AddWeight(7, 20)
        ' Adding 20 to id 7 merged into its existing 10, so only ids 7 and 3 are stored.
        Assert.Equal(1, l.Counter)
        Assert.Equal(30, l.FindWeight(7))
        l.ReverseSort()
        Assert.Equal(7, l.Id(0))
        l.Sort()
        Assert.Equal(3, l.Id(0))
    End Sub

    <Fact>
    Public Sub PercentifyTurnsWeightsIntoShares()
        Dim l As New SimpleList
        l.Add(1, 1)
        l.Add(2, 3)
        l.Percentify()
        Assert.Equal(25, l.Weight(0))
        Assert.Equal(75, l.Weight(1))
    End Sub

    <Fact>
    Public Sub WeightedPickNeverTakesZeroWeightAndRepeatsForASeed()
        Dim l As New SimpleList
        Dim seed As Integer
        l.Add(1, 0)
        l.Add(2, 5)
        For seed = 1 To 50
            Assert.Equal(2, l.GetRandomIdbasedOnWeightWithSeed(seed))
        Next
        l.Add(3, 5)
        Assert.Equal(l.GetRandomIdbasedOnWeightWithSeed(99), l.GetRandomIdbasedOnWeightWithSeed(99))
        Assert.Equal(-1, New SimpleList().GetRandomIdbasedOnWeightWithSeed(1))
    End Sub

    <Fact>
    Public Sub LongListCloneCopiesItsRecords()
        Dim l As New SimpleListLONG
        l.Add(5000000000L, 7, 3)
        Dim c = l.Clone()
        Assert.Equal(0, c.Counter)
        Assert.Equal(5000000000L, c.Id(0))
        Assert.Equal(7L, c.Weight(0))
    End Sub

End Class
