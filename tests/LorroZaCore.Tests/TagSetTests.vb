Imports LorroZa.Core.Tags

''' <summary>
''' Tag sets as entities store them: bar-delimited, one entry per name whatever its case.
''' </summary>
Public Class TagSetTests

    <Fact>
    Public Sub StoredFormRoundTripsWithoutBlanksOrRepeats()
        Dim tags = TagSet.Parse("|Sales| sales ||north|")
        Assert.Equal(2, tags.Count)
        Assert.Contains("NORTH", tags)
        ' The spelling added first is kept, and the names are sorted without regard to case.
        Assert.Equal("|north|Sales|", TagSet.Format(tags))
        Assert.Null(TagSet.Format(TagSet.Parse("  ")))
    End Sub

    <Fact>
    Public Sub ClearRemovesTheNamesThatMatchThePattern()
        Dim tags = TagSet.Parse("|open-a|open-b|closed|")
        tags.Clear("open-*")
        Assert.Equal({"closed"}, tags.Sorted())
    End Sub

End Class
