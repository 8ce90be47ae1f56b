Imports LorroZa.Core.Processes

''' <summary>
''' A process's statuses as its set holds them before they are saved.
''' </summary>
Public Class ProcessStatusTests

    <Fact>
    Public Sub TwoNewStatusesOfANewProcessAreBothKept()
        Dim process As New Process(Nothing, "Claims")
        Dim open = process.Status.Add("Open", "open.png")
        Dim closed = process.Status.Add("Closed", "closed.png")

        Assert.Equal(2, process.Status.Count)
        Assert.NotEqual(open, closed)
        Assert.True(process.Status.Contains(closed))
    End Sub

End Class
