Imports LorroZa.Services.Security
Imports LorroZa.Web.Resources

Public Class ResourceMessageTests

    <Fact>
    Public Sub AServiceErrorReadsItsTextByContractAndCodeAsHtml()
        ' The text is looked up by the contract type and code 5 and wrapped in a paragraph; Trim
        ' drops the whitespace around it.
        Dim message = ResourceMessage.GetMessage(Of ILoginService)(5)

        Assert.Equal("<p>" & LorroZa_Services_Security.ILoginService_5 & "</p>", message.Trim())
    End Sub

    <Fact>
    Public Sub AnUnknownCodeFallsBackToTheDefaultThenTheGenericMessage()
        Assert.Equal("<p>Try again</p>", ResourceMessage.GetMessage(Of ILoginService)(99, "Try again").Trim())
        ' With code 99 unknown, the given default is used; a default of only spaces gives way to
        ' the generic message.
        Assert.Equal("<p>" & ResourceMessage.GENERIC_ERR_MESSAGE & "</p>", ResourceMessage.GetMessage(GetType(ResourceMessageTests), 1, "  ").Trim())
    End Sub

End Class
