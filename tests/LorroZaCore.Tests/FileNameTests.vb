''' <summary>
''' File names that exports and packages are given: the root, a timestamp, the extension.
''' </summary>
Public Class FileNameTests

    <Fact>
    Public Sub ARootWithAPeriodKeepsItAndTheWholeTimestamp()
        Assert.Matches("^report\.v2_\d{4}(_\d\d){5}\.zip$", LorroZa.Core.Application.FormatFileName("report.v2", ".zip"))
    End Sub

End Class
