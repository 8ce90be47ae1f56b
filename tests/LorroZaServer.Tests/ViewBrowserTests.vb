Imports Sydatra.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Services.Views
Imports LorroZa.Services.Views.Personal

''' <summary>
''' The Hub's global and personal view pages: their view states from the personal view service, run as the web layer
''' runs a view state (ViewState.CreateQuery, Query.Execute), over a published view and the user's copies of it.
''' </summary>
Public Class ViewBrowserTests

    Public Sub New()
        ' Server.Init guards itself against a second start, but QueryConfiguration.Init below runs
        ' again for every test instance.
        Server.Init()
        ' As ServerManager.Init does before the services run.
        QueryConfiguration.Init()
    End Sub

    ''' <summary>
    ''' Decodes the view state ID into a view ID and state, runs that state's query as the web layer
    ''' does, and returns each row's object name.
    ''' </summary>
    Private Shared Function Names(viewStateID As String) As List(Of String)
        Using New DataSession
            Dim map As New ViewStateIDProvider(viewStateID)
            ' ToList reads every row before End Using closes the session; without it, the lazy
            ' Select would run after the session is gone.
            Return View.Load(map.ViewID.Value).GetState(map).CreateQuery().Execute(0, 0).GetRows().Select(Function(r) CStr(r(Query.OBJECT_NAME))).ToList()
        End Using
    End Function

    <Fact>
    Public Sub TheGlobalPageListsPublicViewsAndThePersonalPageTheUsersOwn()
        ' Eight hex characters from a GUID tag this test's views, and EndsWith(token) filters out
        ' views that other tests have added to the shared database.
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsUser("admin")
            Dim templateID As Integer
            Using New DataSession
                ' The template whose CustomID is 'entity' supplies the TemplateID for the new
                ' view; UniqueResult expects exactly one such row.
                templateID = CurrentSession.CreateSQLQuery("SELECT [TemplateID] FROM [dbo].[Query_Template] WHERE [CustomID] = 'entity'").UniqueResult(Of Integer)()
            End Using
            ' A view published in the Manage area, and the user's private and public copies of it.
            Dim published = New ViewServiceClient().AddView(New ViewDTO With {.Name = "Ships " & token, .TemplateId = templateID, .IsPublic = True})
            Assert.False(published.HasError, published.Error?.Message)
            Dim views As New PersonalViewServiceClient()
            ' The admin saves a private copy here and a public copy on the next line, both made
            ' from the published view.
            Assert.False(views.SaveAs(New PersonalViewDTO With {.ViewID = published.Data.Value, .Name = "My ships " & token}).HasError)
            Assert.False(views.SaveAs(New PersonalViewDTO With {.ViewID = published.Data.Value, .Name = "Shared ships " & token, .IsPublic = True}).HasError)

            Dim globalPage = views.GetGlobalViewStateID()
            Assert.False(globalPage.HasError, globalPage.Error?.Message)
            ' The global page must list the two public views, not the private copy. Assert.Equal
            ' compares sequences in order, so the page must also return them in this order.
            Assert.Equal({"Shared ships " & token, "Ships " & token}, Names(globalPage.Data).Where(Function(n) n.EndsWith(token)))

            Dim personalPage = views.GetPersonalViewStateID()
            Assert.False(personalPage.HasError, personalPage.Error?.Message)
            ' The personal page lists only the user's own copies, private and public, and not the
            ' published view they came from.
            Assert.Equal({"My ships " & token, "Shared ships " & token}, Names(personalPage.Data).Where(Function(n) n.EndsWith(token)))
        End Using
    End Sub

    <Fact>
    Public Sub AUsersViewIsNotSavedOverByAnotherUser()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim viewID As Integer
        Using CurrentUser.AsUser("admin")
            Dim templateID As Integer
            Using New DataSession
                templateID = CurrentSession.CreateSQLQuery("SELECT [TemplateID] FROM [dbo].[Query_Template] WHERE [CustomID] = 'entity'").UniqueResult(Of Integer)()
            End Using
            Dim published = New ViewServiceClient().AddView(New ViewDTO With {.Name = "Ships " & token, .TemplateId = templateID, .IsPublic = True})
            ' viewID is the admin's public copy, so another user can see it but does not own it.
            viewID = New PersonalViewServiceClient().SaveAs(New PersonalViewDTO With {.ViewID = published.Data.Value, .Name = "My ships " & token, .IsPublic = True}).Data.Value
            ' A second user with a token-based name and address is created by the admin, so the
            ' next block can act as someone other than the copy's owner.
            Dim added = New LorroZa.Services.Security.UserServiceClient().AddUser(New LorroZa.Services.Security.UserDTO With {.Name = "oth" & token, .Email = "oth" & token & "@example.test"})
            Assert.False(added.HasError, added.Error?.Message)
        End Using

        Using CurrentUser.AsUser("oth" & token)
            ' Another user saving over the admin's view ID must be refused with an error response.
            Assert.True(New PersonalViewServiceClient().Save(New PersonalViewDTO With {.ViewID = viewID, .Name = "Taken " & token}).HasError)
        End Using
        Using CurrentUser.AsUser("admin")
            ' Load takes the ID as a string. The admin's copy must still carry its original name
            ' and public flag, so the refused save changed nothing.
            Dim loaded = New PersonalViewServiceClient().Load(CStr(viewID)).Data
            Assert.Equal(("My ships " & token, True), (loaded.Name, loaded.IsPublic))
        End Using
    End Sub

End Class
