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
    ''' A view's grid configuration formats its date columns: the Users view's last sign-in.
    ''' </summary>
    <Fact>
    Public Sub AViewsGridConfigurationFormatsItsDateColumn()
        Dim cookies = SignIn()
        Dim users = App.Request("/Manage/Users/Index", Nothing, cookies)
        Dim state = Text.RegularExpressions.Regex.Match(users.Body, """viewStateId"":""([^""]+)""").Groups(1).Value
        Dim config = App.Request("/Hub/View/GetConfiguration?viewStateId=" & Uri.EscapeDataString(state), Nothing, cookies)
        Assert.Equal(HttpStatusCode.OK, config.StatusCode)
        Assert.Contains("GridColumnFormat.Date(LastLogin, 'g')", config.Body)
    End Sub

    ''' <summary>
    ''' The icon picker finds the icons that the site ships by a word of their names.
    ''' </summary>
    <Fact>
    Public Sub IconPickerFindsTheShippedIcons()
        Dim found = App.Request("/Shared/Icon/Query?term=folder%20view", Nothing, SignIn())
        Assert.Equal(HttpStatusCode.OK, found.StatusCode)
        Assert.Equal("{""data"":[{""name"":""folder view"",""icon"":""folder_view.png""}],""totalCount"":1}", found.Body)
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

    ''' <summary>
    ''' An upload is stored in the uploads folder of the work directory that the settings name, under the id it answers.
    ''' </summary>
    <Fact>
    Public Sub UploadIsStoredUnderItsId()
        Dim answer = App.Upload("/Uploads.ashx", "notes.txt", Text.Encoding.UTF8.GetBytes("uploaded"), SignIn())
        Assert.Equal(HttpStatusCode.OK, answer.StatusCode)
        Dim uid = Text.RegularExpressions.Regex.Match(answer.Body, "^{""name"":""notes.txt"",""uid"":""(\w+)""}$").Groups(1).Value
        Dim stored = Path.Combine(App.Setting("sys.application.work.directory"), "Uploads", uid & ".txt")
        Assert.Equal("uploaded", File.ReadAllText(stored))
    End Sub

    ''' <summary>
    ''' A resource file added from an upload is served under ~/resources by the resource path provider.
    ''' </summary>
    <Fact>
    Public Sub AddedResourceIsServed()
        Dim cookies = SignIn()
        Dim upload = App.Upload("/Uploads.ashx", "logo.png", Text.Encoding.UTF8.GetBytes("resource bytes"), cookies)
        Dim uid = Text.RegularExpressions.Regex.Match(upload.Body, """uid"":""(\w+)""").Groups(1).Value
        ' Named anew each run: the served files are cached in the work directory, which every run shares.
        Dim name = "logo-" & uid & ".png"
        Dim added = App.Request("/Manage/Resources/AddFile", "uploadId=" & uid & ".png&file.Name=" & name & "&fileMode=Fail", cookies)
        Assert.Equal(HttpStatusCode.OK, added.StatusCode)
        Assert.Contains("""id"":", added.Body)
        Dim served = App.Request("/resources/" & name, Nothing, New CookieContainer)
        Assert.Equal(HttpStatusCode.OK, served.StatusCode)
        Assert.Equal("resource bytes", served.Body)
    End Sub

End Class
