''' <summary>
''' Markup posted form-encoded, as the browser's client posts it: taken where the action turns request validation off
''' (ValidateInput(False)), refused everywhere else. Part of WebAppTests, whose site they share.
''' </summary>
Partial Public Class WebAppTests

    <Fact>
    Public Sub MarkupIsTakenOnlyWhereTheActionAcceptsIt()
        Dim cookies = App.SignIn()
        Dim stored = App.Request("/Manage/Maintenance/SetMessage", "content=" & Uri.EscapeDataString("<b>Down</b> at noon"), cookies)
        Assert.Equal(HttpStatusCode.OK, stored.StatusCode)
        Assert.Equal("{""content"":""<b>Down</b> at noon""}", App.Request("/Manage/Maintenance/GetMessage", Nothing, cookies).Body)

        Dim refused = App.Request("/Manage/MailQueue/TestMailSettings", "sendTo=" & Uri.EscapeDataString("<b>ops</b>@example.test"), cookies)
        Assert.Contains("A potentially dangerous Request.Form value was detected", refused.Body)
    End Sub

End Class
