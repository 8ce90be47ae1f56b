''' <summary>
''' The administrator signs in on a new database and reaches each area. A new user must change the initial password
''' first: the sign-in leads to the password change, which signs in with the new one. Each test signs in for itself.
''' </summary>
Public Class WebAppTests
    Implements IClassFixture(Of WebApp)

    Private ReadOnly App As WebApp

    Public Sub New(app As WebApp)
        Me.App = app
    End Sub

    <Fact>
    Public Sub FirstSignInLeadsThroughThePasswordChange()
        Dim cookies As New CookieContainer
        Dim login = App.Request("/Shared/Account/LogIn", "UserName=bea&Password=admin", cookies)
        Assert.Equal(HttpStatusCode.Found, login.StatusCode)
        Assert.Contains("/Shared/Account/PasswordChange", login.Location)
        Assert.DoesNotContain("Password=admin", login.Location)
        Dim change = App.Request("/Shared/Account/PasswordChange", "Username=bea&OldPassword=admin&NewPassword=Bea-0123456789", cookies)
        Assert.Equal(HttpStatusCode.Found, change.StatusCode)
        Assert.Equal(WebApp.VirtualDirectory & "/Hub/Home", change.Location)
    End Sub

    ''' <summary>
    ''' The new password is stored even when its owner may not sign in (here: no licence); the answer is the sign-in
    ''' page with the reason.
    ''' </summary>
    <Fact>
    Public Sub PasswordChangeOfAUserWhoMayNotSignInAnswersTheSignInPage()
        Dim change = App.Request("/Shared/Account/PasswordChange", "Username=ann&OldPassword=admin&NewPassword=Ann-0123456789", New CookieContainer)
        Assert.Equal(HttpStatusCode.OK, change.StatusCode)
        Assert.Contains("not licensed", change.Body)
        Assert.Contains("not licensed", App.Request("/Shared/Account/LogIn", "UserName=ann&Password=Ann-0123456789", New CookieContainer).Body)
    End Sub

    ''' <summary>
    ''' A password reset or e-mail verification link whose code is unknown is answered as not valid (not as expired):
    ''' the password and registration services answer their contracts' codes, whose messages the account pages show.
    ''' </summary>
    <Fact>
    Public Sub UnknownResetAndVerificationCodesAreAnsweredAsNotValid()
        Dim reset = App.Request("/Shared/Account/PasswordReset?id=" & Guid.NewGuid().ToString("N"), Nothing, New CookieContainer)
        Assert.Equal(HttpStatusCode.OK, reset.StatusCode)
        Assert.Contains("The password reset link is not valid.", reset.Body)
        Dim verification = App.Request("/Shared/Account/Verification/" & Guid.NewGuid().ToString("N"), Nothing, New CookieContainer)
        Assert.Equal(HttpStatusCode.OK, verification.StatusCode)
        Assert.Contains("The verification link is not valid.", verification.Body)
    End Sub

    <Fact>
    Public Sub AdministratorSignsInWithTheChangedPassword()
        Dim cookies As New CookieContainer
        Dim wrong = App.Request("/Shared/Account/LogIn", "UserName=admin&Password=admin", cookies)
        Assert.Equal(HttpStatusCode.OK, wrong.StatusCode)
        Assert.Contains("incorrect", wrong.Body)
        Dim login = App.Request("/Shared/Account/LogIn", "UserName=admin&Password=" & WebApp.AdminPassword, cookies)
        Assert.Equal(WebApp.VirtualDirectory & "/Hub/Home", login.Location)
        Assert.Equal(HttpStatusCode.OK, App.Request("/Manage/Home/Index", Nothing, cookies).StatusCode)
    End Sub

    <Fact>
    Public Sub ManageAreaAnswersTheAdministratorOnly()
        Assert.Contains("/Shared/Account/LogIn", App.Request("/Manage/Tags/Index", Nothing, New CookieContainer).Location)
        Dim tags = App.Request("/Manage/Tags/Index", Nothing, App.SignIn())
        Assert.Equal(HttpStatusCode.OK, tags.StatusCode)
        Assert.StartsWith("{""viewStateId"":", tags.Body)
    End Sub

    ''' <summary>
    ''' A posted arbiter names only its own type: the engine finds the feature set that a part's registrar
    ''' registered for the target it loads, and builds that set's editors.
    ''' </summary>
    <Fact>
    Public Sub TargetEditorBuildsTheRegisteredFeatureSet()
        Dim edit = App.Request("/Hub/Target/Edit", "arbiter.Type=LorroZa.Web.Manage.Modules.Security.GroupArbiter", App.SignIn())
        Assert.Equal(HttpStatusCode.OK, edit.StatusCode)
        Assert.Contains("""Editors"":{""general"":[", edit.Body)
    End Sub

    ''' <summary>
    ''' A view's grid configuration formats its date columns: the Users view's last sign-in.
    ''' </summary>
    <Fact>
    Public Sub AViewsGridConfigurationFormatsItsDateColumn()
        Dim cookies = App.SignIn()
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
        Dim found = App.Request("/Shared/Icon/Query?term=folder%20view", Nothing, App.SignIn())
        Assert.Equal(HttpStatusCode.OK, found.StatusCode)
        Assert.Equal("{""data"":[{""name"":""folder view"",""icon"":""folder_view.png""}],""totalCount"":1}", found.Body)
    End Sub

    ''' <summary>
    ''' The hub's pages stay behind the licence check: with no licence the check answers.
    ''' </summary>
    <Fact>
    Public Sub HubAreaAnswersUnlicensed()
        Dim home = App.Request("/Hub/Home/Index", Nothing, App.SignIn())
        Assert.Contains("License not found", home.Body)
        Assert.Equal(HttpStatusCode.OK, home.StatusCode)
    End Sub

    ''' <summary>
    ''' A client that sends no Accept header is answered the licence check's page as well.
    ''' </summary>
    <Fact>
    Public Sub HubAreaAnswersUnlicensedWithoutAnAcceptHeader()
        Using home = Send("/Hub/Home/Index", Sub(req) req.CookieContainer = App.SignIn()), r As New StreamReader(home.GetResponseStream())
            Assert.Equal(HttpStatusCode.OK, home.StatusCode)
            Assert.Contains("License not found", r.ReadToEnd())
        End Using
    End Sub

    ''' <summary>
    ''' An upload is stored in the uploads folder of the work directory that the settings name, under the id it answers.
    ''' </summary>
    <Fact>
    Public Sub UploadIsStoredUnderItsId()
        Dim answer = App.Upload("/Uploads.ashx", "notes.txt", Text.Encoding.UTF8.GetBytes("uploaded"), App.SignIn())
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
        Dim cookies = App.SignIn()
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

    <Fact>
    Public Sub MissingResourceAnswersNotFound()
        Assert.Equal(HttpStatusCode.NotFound, App.Request("/resources/nothing-here.css", Nothing, New CookieContainer).StatusCode)
    End Sub

    ''' <summary>
    ''' The built-in plugin is registered at the start: the plugins' view lists it and plugins.js adds it.
    ''' </summary>
    <Fact>
    Public Sub PluginsViewListsTheBuiltInPlugin()
        Dim cookies = App.SignIn()
        Dim view = Text.RegularExpressions.Regex.Match(App.Request("/Manage/Plugins/Index", Nothing, cookies).Body, """viewStateId"":""([^""]+)""").Groups(1).Value
        Assert.Contains("""ObjectName"":""Built-In""", App.Request("/Hub/View/Query", "viewStateId=" & view & "&take=50&page=1", cookies).Body)
        Assert.Contains("""id"":""builtin""", App.Request("/plugins/plugins.js", Nothing, cookies).Body)
    End Sub

    ''' <summary>
    ''' A browser connected to the maintenance hub by server-sent events receives the warning that the maintenance timer
    ''' broadcasts (every 30 seconds) while maintenance is scheduled.
    ''' </summary>
    <Fact>
    Public Sub MaintenanceWarningReachesAConnectedBrowser()
        Dim cookies = App.SignIn()
        Dim hub = "clientProtocol=1.5&connectionData=" & Uri.EscapeDataString("[{""name"":""maintenance""}]")
        Dim token = Text.RegularExpressions.Regex.Match(App.Request("/signalr/negotiate?" & hub, Nothing, cookies).Body, """ConnectionToken"":""([^""]+)""").Groups(1).Value
        Dim query = hub & "&transport=serverSentEvents&connectionToken=" & Uri.EscapeDataString(token)
        Dim connect = CType(WebRequest.Create(App.Url & "/signalr/connect?" & query), HttpWebRequest)
        connect.CookieContainer = cookies
        Using answer = connect.GetResponse(), events As New StreamReader(answer.GetResponseStream())
            Assert.Equal("data: initialized", events.ReadLine())
            App.Request("/signalr/start?" & query, Nothing, cookies)
            Try
                App.Request("/Manage/Maintenance/Schedule", "StartAt=" & DateTime.UtcNow.AddMinutes(10).ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"), cookies)
                Dim until = DateTime.Now.AddSeconds(60), line As String
                Do
                    line = events.ReadLine()
                Loop Until line Is Nothing OrElse line.Contains("broadcastMaintenanceModeWarning") OrElse DateTime.Now > until
                Assert.Contains("""timeUntil"":""9 minutes, ", line)
            Finally
                App.Request("/Manage/Maintenance/Stop", "", cookies)
            End Try
        End Using
    End Sub

End Class
