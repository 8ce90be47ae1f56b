Imports LorroZa.Client.Shared.Web
Imports LorroZa.Web

Public Class TaskTests

    Shared Sub New()
        Host.User("clerk", "Users")
    End Sub

    <Fact>
    Public Sub PollingAnUnknownTaskRaisesTheServicesError()
        ' A fresh random Guid names no stored task, so Status is expected to raise RuleViolation
        ' carrying Code 0.
        Dim ex = Assert.Throws(Of RuleViolation)(Sub() Host.Invoke(New TaskController(), "Status", "clerk", New With {.id = Guid.NewGuid()}))
        Assert.Equal(0, ex.Code)
    End Sub

End Class
