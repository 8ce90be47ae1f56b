''' <summary>
''' A request's data session as the application opens it (HandleTransaction): open while the posted data is bound,
''' and kept through the administrator check. Part of WebAppTests, whose site and signed-in administrator they share.
''' </summary>
Partial Public Class WebAppTests

    ''' <summary>
    ''' The parts of the administrator's view state of the tag list: "user.entity.folder.view.editor".
    ''' </summary>
    Private Function TagsViewState(cookies As CookieContainer) As String()
        Dim tags = App.Request("/Manage/Tags/Index", Nothing, cookies)
        Return Text.RegularExpressions.Regex.Match(tags.Body, """viewStateId"":""([^""]+)""").Groups(1).Value.Split("."c)
    End Function

    ''' <summary>
    ''' The group editor posts the membership with the group, and the membership feature reads the database while
    ''' it is bound: the group is stored with its member and its editor reads it back.
    ''' </summary>
    <Fact>
    Public Sub GroupIsSavedWithTheMembershipThatTheEditorPosts()
        Dim cookies = App.SignIn()
        Dim admin = TagsViewState(cookies)(0)
        Const Arbiter As String = "arbiter.Type=LorroZa.Web.Manage.Modules.Security.GroupArbiter"
        Const Groups As String = "&context.FeatureSet.Groups"
        Dim save = App.Request("/Hub/Target/Save", "context." & Arbiter &
            Groups & "[0].ID=general" & Groups & "[0].Features[0].Binding=LorroZa.Web.Manage.Modules.Security.GroupGeneralFeature" &
            Groups & "[0].Features[0].GroupName=Reviewers" &
            Groups & "[1].ID=membership" & Groups & "[1].Features[0].Binding=LorroZa.Web.Manage.Modules.Security.GroupMembershipFeature" &
            Groups & "[1].Features[0].UsersToAdd[0]=" & admin, cookies)
        Assert.Equal(HttpStatusCode.OK, save.StatusCode)
        Assert.Contains("""UsersAdded"":[" & admin & "]", save.Body)
        Dim id = Text.RegularExpressions.Regex.Match(save.Body, "^{""Target"":{[^{}]*""ID"":(\d+)").Groups(1).Value
        Dim edit = App.Request("/Hub/Target/Edit", Arbiter & "&arbiter.ID=" & id, cookies)
        Assert.Contains("""GroupName"":""Reviewers""", edit.Body)
    End Sub

    ''' <summary>
    ''' A view's bounds are changed twice behind the administrator check, whose user lookup commits on entry: the
    ''' first change makes the view's stored state, the second updates it, and the dialog reads the second back.
    ''' </summary>
    <Fact>
    Public Sub ViewBoundsChangedBehindTheAdministratorCheckAreStored()
        Dim cookies = App.SignIn()
        Dim state = TagsViewState(cookies)
        state(4) = "editor"
        Dim id = String.Join(".", state)
        Dim dialog = "/Hub/ViewBounds/ColumnsDialog?viewStateId=" & Uri.EscapeDataString(id)
        For Each name In {"Notes", "Summary"}
            Dim columns = Uri.EscapeDataString("[{""id"":""Description"",""name"":""" & name & """}]")
            Assert.Equal(HttpStatusCode.OK, App.Request(dialog, "ViewStateId=" & Uri.EscapeDataString(id) & "&Data=" & columns, cookies).StatusCode)
        Next
        Assert.Contains("{""id"":""Description"",""name"":""Summary""", WebUtility.HtmlDecode(App.Request(dialog, Nothing, cookies).Body))
    End Sub

End Class
