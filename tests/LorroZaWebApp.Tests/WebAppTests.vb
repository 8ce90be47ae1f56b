''' <summary>
''' The administrator signs in on a new database and reaches each area. A new database's administrator must change
''' the initial password first: the sign-in leads to the password change, which signs in with the new one.
''' </summary>
Public Class WebAppTests
    Implements IClassFixture(Of WebApp)

    Private Const NewPassword As String = "Admin-0123456789"
    Private Shared SignedIn As CookieContainer
    Private ReadOnly App As WebApp

    Public Sub New(app As WebApp)
        Me.App = app
    End Sub

    ''' <summary>
    ''' The administrator, signed in once for all the tests.
    ''' </summary>
    Private Function SignIn() As CookieContainer
        If SignedIn Is Nothing Then
            Dim cookies As New CookieContainer
            Dim login = App.Request("/Shared/Account/LogIn", "UserName=admin&Password=admin", cookies)
            Assert.Equal(HttpStatusCode.Found, login.StatusCode)
            Assert.Contains("/Shared/Account/PasswordChange", login.Location)
            Dim change = App.Request("/Shared/Account/PasswordChange", "Username=admin&OldPassword=admin&NewPassword=" & NewPassword, cookies)
            Assert.Equal(HttpStatusCode.Found, change.StatusCode)
            Assert.Equal("/Hub/Home", change.Location)
            SignedIn = cookies
        End If
        Return SignedIn
    End Function

    <Fact>
    Public Sub AdministratorSignsInWithTheChangedPassword()
        SignIn()
        Dim cookies As New CookieContainer
        Dim wrong = App.Request("/Shared/Account/LogIn", "UserName=admin&Password=admin", cookies)
        Assert.Equal(HttpStatusCode.OK, wrong.StatusCode)
        Assert.Contains("incorrect", wrong.Body)
        Dim login = App.Request("/Shared/Account/LogIn", "UserName=admin&Password=" & NewPassword, cookies)
        Assert.Equal("/Hub/Home", login.Location)
        Assert.Equal(HttpStatusCode.OK, App.Request("/Manage/Home/Index", Nothing, cookies).StatusCode)
    End Sub

    <Fact>
    Public Sub ManageAreaAnswersTheAdministratorOnly()
        Assert.Contains("/Shared/Account/LogIn", App.Request("/Manage/Tags/Index", Nothing, New CookieContainer).Location)
        Dim tags = App.Request("/Manage/Tags/Index", Nothing, SignIn())
        Assert.Equal(HttpStatusCode.OK, tags.StatusCode)
        Assert.StartsWith("{""viewStateId"":", tags.Body)
    End Sub

    ''' <summary>
    ''' A posted arbiter names only its own type: the engine finds the feature set that a part's registrar
    ''' registered for the target it loads, and builds that set's editors.
    ''' </summary>
    <Fact>
    Public Sub TargetEditorBuildsTheRegisteredFeatureSet()
        Dim edit = App.Request("/Hub/Target/Edit", "arbiter.Type=LorroZa.Web.Manage.Modules.Security.GroupArbiter", SignIn())
        Assert.Equal(HttpStatusCode.OK, edit.StatusCode)
        Assert.Contains("""Editors"":{""general"":[", edit.Body)
    End Sub

    ''' <summary>
    ''' The hub's pages stay behind the licence check: with no licence the check answers.
    ''' </summary>
    <Fact>
    Public Sub HubAreaAnswersUnlicensed()
        Dim home = App.Request("/Hub/Home/Index", Nothing, SignIn())
        Assert.Contains("License not found", home.Body)
        Assert.Equal(HttpStatusCode.OK, home.StatusCode)
    End Sub

End Class
