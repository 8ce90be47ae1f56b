Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Jobs of the started web application, each as the browser's client runs it with the administrator signed in:
''' the Manage actions, the Target editor's arbiters and the views' queries that list what they store.
''' </summary>
Partial Public Class WebAppTests

    Private Shared Function Form(ParamArray pairs As String()) As String
        Return String.Join("&", Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(2 * i) & "=" & Uri.EscapeDataString(pairs(2 * i + 1))))
    End Function

    Private Shared Function Match(body As String, pattern As String) As String
        Dim found = Regex.Match(body, pattern)
        Assert.True(found.Success, pattern & " not in " & body)
        Return found.Groups(1).Value
    End Function

    ''' <summary>The rows of the view whose state the page's Index action names, as the page's grid asks for them.</summary>
    Private Function Rows(indexPath As String) As String
        Dim viewStateId = Match(App.Request(indexPath, Nothing, App.SignIn()).Body, """viewStateId"":""([^""]+)""")
        Return App.Request("/Hub/View/Query", Form("viewStateId", viewStateId, "skip", "0", "take", "100", "page", "1", "pageSize", "100"), App.SignIn()).Body
    End Function

    ''' <summary>Saves a new target through the Target editor: the arbiter and its one feature's posted values.</summary>
    Private Function SaveTarget(arbiter As String, feature As String, ParamArray values As String()) As String
        Const f = "context.FeatureSet.Groups[0].Features[0]."
        Dim posted As New List(Of String) From {"context.Arbiter.Type", arbiter, "context.FeatureSet.Groups[0].ID", "general", f & "Binding", feature}
        For i = 0 To values.Length - 1 Step 2
            posted.AddRange({f & values(i), values(i + 1)})
        Next
        Dim saved = App.Request("/Hub/Target/Save", Form(posted.ToArray()), App.SignIn())
        Assert.Equal(HttpStatusCode.OK, saved.StatusCode)
        Return saved.Body
    End Function

    ''' <summary>
    ''' A save that the Target editor refuses (the arbiter's and its features' JSON): the property of the feature that the
    ''' refusal lands on, or "" where it lands on none.
    ''' </summary>
    Private Function RefusedOn(arbiter As String, features As String) As String
        Dim refused = PostJson("/Hub/Target/Save", Context(arbiter, features))
        Assert.Equal(HttpStatusCode.BadRequest, refused.StatusCode)
        Return Match(refused.Body, "^\[{""key"":""(?:context\.FeatureSet\.Groups\[0\]\.Features\[\d\]\.)?(\w*)"",")
    End Function

    Private Function Send(path As String, setup As Action(Of HttpWebRequest)) As HttpWebResponse
        Dim req = CType(WebRequest.Create(App.Url & path), HttpWebRequest)
        req.AllowAutoRedirect = False
        setup(req)
        Try
            Return CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CType(ex.Response, HttpWebResponse)
        End Try
    End Function

    ''' <summary>
    ''' The first session records the site's URL as its request named it, and the resources' links start with it (with
    ''' none recorded they would name the machine).
    ''' </summary>
    <Fact>
    Public Sub TheFirstSessionRecordsTheSiteUrlForTheApplication()
        Dim upload = App.Upload("/Uploads.ashx", "mark.png", Text.Encoding.UTF8.GetBytes("mark"), App.SignIn())
        Dim uid = Match(upload.Body, """uid"":""(\w+)""")
        Dim id = Match(App.Request("/Manage/Resources/AddFile", Form("uploadId", uid & ".png", "file.Name", "mark-" & uid & ".png", "fileMode", "Fail"), App.SignIn()).Body, """id"":""([^""]+)""")

        Dim file = App.Request("/Hub/Target/Edit", Form("arbiter.Type", "LorroZa.Web.Manage.Modules.Resources.FileArbiter", "arbiter.ID", id), App.SignIn())
        Assert.Equal(App.Url, Match(file.Body, """URL"":""(.+?)/resources/mark-"))
    End Sub

    ''' <summary>
    ''' The Error route's page; a refused request of the client's answered with the message screen's address, whose
    ''' page shows the refusal; and an unhandled error (an action called without its id) shown and kept in the event log.
    ''' </summary>
    <Fact>
    Public Sub MessagesAndErrorsAreShownAndAnErrorIsLogged()
        Dim notFound = App.Request("/Error/404/Page%20not%20found", Nothing, New CookieContainer)
        Assert.Equal(HttpStatusCode.NotFound, notFound.StatusCode)
        Assert.Contains("<p>Page not found</p>", notFound.Body)

        Dim redirect As String
        Using refused = Send("/Hub/Search/Query?term=x", Sub(req)
                                                              req.CookieContainer = App.SignIn()
                                                              req.Accept = "application/json"
                                                              req.Headers("X-Requested-With") = "XMLHttpRequest"
                                                          End Sub)
            Assert.Equal(HttpStatusCode.BadRequest, refused.StatusCode)
            redirect = refused.Headers("Http-Redirect")
        End Using
        Assert.StartsWith(WebApp.VirtualDirectory & "/Shared/Messaging/Message/", redirect)
        Assert.Contains("License not found.", App.Request(redirect.Substring(WebApp.VirtualDirectory.Length), Nothing, New CookieContainer).Body)

        Dim mistake = App.Request("/Manage/ViewPublisher/Duplicate", Form("X-HTTP-Method-Override", "PUT"), App.SignIn())
        Assert.Contains("<title>Application Warning</title>", mistake.Body)
        Assert.Contains("ArgumentException: The parameters dictionary contains a null entry for parameter &#39;viewId&#39;", Rows("/Manage/EventLog/Index"))
    End Sub

    <Fact>
    Public Sub TheIdentityPickerFindsUsersAndGroups()
        Assert.Matches("^{""viewStateId"":""\d+\.\*\.\*\.\d+\.\*""}$", App.Request("/Shared/Identity/Find", Nothing, App.SignIn()).Body)

        Dim found = App.Request("/Shared/Identity/Query?term=adm", Nothing, App.SignIn()).Body
        Assert.Contains("""IdentityName"":""admin""", found)
        Assert.Contains("""IdentityName"":""Administrators""", found)
    End Sub

    <Fact>
    Public Sub ASystemVariableIsCreatedListedAndDeleted()
        Const Module_ = "LorroZa.Web.Manage.Modules.SystemVariables."
        Dim name = "Rate" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim saved = SaveTarget(Module_ & "SystemVariableArbiter", Module_ & "SystemVariableFeature", "Type", "3", "Name", name, "Value", "21")
        Dim id = Match(saved, """Target"":{""ID"":""([^""]+)""")
        Assert.Contains("""ObjectName"":""" & name & """,""Description"":null,""Value"":""21""", Rows("/Manage/SystemVariables/Index"))
        ' A second variable of the name is refused on the name.
        Assert.Equal("Name", RefusedOn("{""Type"":""" & Module_ & "SystemVariableArbiter""}", "{""Binding"":""" & Module_ & "SystemVariableFeature"",""Type"":3,""Name"":""" & name & """,""Value"":""22""}"))

        Dim started = App.Request("/Manage/SystemVariables/Delete", Form("X-HTTP-Method-Override", "DELETE", "ids[0]", id), App.SignIn())
        Dim task = Match(started.Body, """TaskID"":""([^""]+)""")
        Assert.True(SpinWait.SpinUntil(Function() App.Request("/Shared/Task/Status?id=" & task, Nothing, App.SignIn()).Body.Contains("""Complete"":true"), 15000))
        Assert.DoesNotContain(name, Rows("/Manage/SystemVariables/Index"))
    End Sub

    ''' <summary>A shared view made in the Target editor, then listed, duplicated, its users' states reset, and deleted.</summary>
    <Fact>
    Public Sub ASharedViewIsPublishedDuplicatedResetAndDeleted()
        Const Module_ = "LorroZa.Web.Manage.Modules.Views."
        Dim name = "Open " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim editor = App.Request("/Hub/Target/Edit", Form("arbiter.Type", Module_ & "ViewArbiter"), App.SignIn()).Body
        Dim template = Match(editor, "{""Name"":""Entities"",""Value"":(\d+)}")
        Dim saved = SaveTarget(Module_ & "ViewArbiter", Module_ & "ViewGeneralFeature", "TemplateId", template, "Name", name, "IsPublic", "true")
        Dim viewId = Match(Rows("/Manage/ViewPublisher/Index"), "{""ObjectId"":(\d+),""ObjectName"":""" & name & """")
        ' The editor answers the new view with its ID, which opens its design.
        Assert.Equal(viewId, Match(saved, "^{""Target"":{""ID"":(\d+),"))

        Dim copy = App.Request("/Manage/ViewPublisher/Duplicate", Form("X-HTTP-Method-Override", "PUT", "viewId", viewId), App.SignIn())
        Dim copyId = Match(copy.Body, "^{""viewId"":(\d+)}$")
        Assert.Contains("{""ObjectId"":" & copyId & ",""ObjectName"":""Copy of " & name & """", Rows("/Manage/ViewPublisher/Index"))

        ' The administrator's state of the view, kept once the view is queried, goes with the reset.
        Const States = "SELECT COUNT(*) FROM [dbo].[Transient_State] WHERE [ViewStateID] = @value;"
        Dim userId = Match(App.Request("/Manage/ViewPublisher/Index", Nothing, App.SignIn()).Body, """viewStateId"":""(\d+)\.")
        Dim state = userId & ".*.*." & viewId & ".*"
        App.Request("/Hub/View/Query", Form("viewStateId", state, "skip", "0", "take", "10", "page", "1", "pageSize", "10"), App.SignIn())
        Assert.Equal(1, CInt(Sql(States, state)))
        Assert.Equal(HttpStatusCode.OK, App.Request("/Manage/ViewPublisher/Reset", Form("viewIds[0]", viewId), App.SignIn()).StatusCode)
        Assert.Equal(0, CInt(Sql(States, state)))

        App.Request("/Manage/ViewPublisher/Delete", Form("X-HTTP-Method-Override", "DELETE", "viewId", viewId, "deleteLinked", "false"), App.SignIn())
        Dim left = Rows("/Manage/ViewPublisher/Index")
        Assert.DoesNotContain("""ObjectName"":""" & name & """", left)
        Assert.Contains("""ObjectName"":""Copy of " & name & """", left)
    End Sub

    ''' <summary>
    ''' A new user saved in the Target editor with the membership that it posts (a user without a licence: the unlicensed
    ''' platform takes no licensed user more), loaded back into the editor and stored in the group; a second user of the
    ''' same name is refused on the name's field.
    ''' </summary>
    <Fact>
    Public Sub AUserIsSavedWithTheMembershipThatTheEditorPosts()
        Const Module_ = "LorroZa.Web.Manage.Modules.Security."
        Const General = "context.FeatureSet.Groups[0].", Membership = "context.FeatureSet.Groups[1]."
        Dim admins = Match(Rows("/Manage/Groups/Index"), "{""ObjectId"":(\d+),""ObjectName"":""Administrators""")
        Dim user = {"context.Arbiter.Type", Module_ & "UserArbiter", General & "ID", "general", General & "Features[0].Binding", Module_ & "UserGeneralFeature",
                    General & "Features[0].UserName", "carl", General & "Features[0].EmailAddress", "carl@example.test", General & "Features[0].Department", "Sales"}
        Dim saved = App.Request("/Hub/Target/Save", Form(user.Concat({Membership & "ID", "membership", Membership & "Features[0].Binding", Module_ & "UserMembershipFeature",
                                                                       Membership & "Features[0].MembershipsToAdd[0]", admins}).ToArray()), App.SignIn())
        Assert.Equal(HttpStatusCode.OK, saved.StatusCode)
        Dim id = Match(saved.Body, "^{""Target"":{""ID"":(\d+),")

        Dim loaded = App.Request("/Hub/Target/Edit", Form("arbiter.Type", Module_ & "UserArbiter", "arbiter.ID", id), App.SignIn()).Body
        Assert.Contains("{""UserName"":""carl"",""EmailAddress"":""carl@example.test"",""FirstName"":null,""LastName"":null,""Title"":null,""Department"":""Sales""", loaded)
        Assert.Equal("Administrators", Sql("SELECT g.[Name] FROM [dbo].[Group_Member] AS m JOIN [dbo].[Identity] AS g ON g.[IdentityID] = m.[GroupID] " &
                                           "JOIN [dbo].[Identity] AS u ON u.[IdentityID] = m.[MemberID] WHERE u.[Name] = @value;", "carl"))

        Dim again = App.Request("/Hub/Target/Save", Form(user), App.SignIn())
        Assert.Equal(HttpStatusCode.BadRequest, again.StatusCode)
        Assert.Equal("[{""key"":""" & General & "Features[0].UserName"",""message"":""Identity name not unique (carl).""}]", again.Body)
    End Sub

    ''' <summary>The administrator's rename of their own account in the user editor is refused on the user name.</summary>
    <Fact>
    Public Sub ARenameOfOnesOwnAccountIsRefusedOnTheName()
        Const Module_ = "LorroZa.Web.Manage.Modules.Security."
        Dim id = Match(Rows("/Manage/Users/Index"), "{""ObjectId"":(\d+),""ObjectName"":""admin""")
        Assert.Equal("UserName", RefusedOn("{""Type"":""" & Module_ & "UserArbiter"",""ID"":" & id & "}",
                                           "{""Binding"":""" & Module_ & "UserGeneralFeature"",""UserName"":""root"",""EmailAddress"":""root@example.test"",""LicenseType"":1}"))
    End Sub

    ''' <summary>A statement with one value (@value) run on the site's database; its first value.</summary>
    Private Shared Function Sql(statement As String, value As String) As Object
        Using con As New SqlConnection(WebApp.ConnectionString)
            con.Open()
            Dim cmd As New SqlCommand(statement, con)
            cmd.Parameters.AddWithValue("@value", value)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A domain's directory sync settings saved in the Target editor, listed, and loaded back into it (the password is
    ''' not sent back), then deleted, which a user of the domain makes ask for a confirmation first. The sync itself
    ''' needs a directory, which there is none of here: the settings stay disabled.
    ''' </summary>
    <Fact>
    Public Sub ActiveDirectorySettingsAreSavedLoadedAndDeleted()
        Const Module_ = "LorroZa.Web.Manage.Modules.Security."
        Dim domain = "CORP" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
        SaveTarget(Module_ & "SyncSettingsArbiter", Module_ & "ActiveDirectoryFeature", "DomainName", domain, "IsEnabled", "false",
                   "HostName", "dc1.corp.example", "HostPort", "389", "Username", "svc-sync", "Password", "Secret-1",
                   "GroupFilter", "(&(objectClass=group)(cn=[name]))", "GroupMember", "member",
                   "UserFilter", "(&(objectClass=user)(sAMAccountName=[name]))", "UserAccount", "sAMAccountName", "UserEmail", "mail")
        Dim id = Match(Rows("/Manage/ActiveDirectory/Index"), "{""ObjectId"":""([^""]+)"",""ObjectName"":""" & domain & """")

        Dim loaded = App.Request("/Hub/Target/Edit", Form("arbiter.Type", Module_ & "SyncSettingsArbiter", "arbiter.ID", id), App.SignIn()).Body
        Assert.Contains("""Target"":{""ID"":""" & id & """,""DomainName"":""" & domain & """,""BaseDN"":null,""IsEnabled"":false,""HostName"":""dc1.corp.example"",""HostPort"":389,""Username"":""svc-sync"",""Password"":null,""GroupFilter"":""(&(objectClass=group)(cn=[name]))""", loaded)

        Sql("INSERT INTO [dbo].[Identity] ([IdentityType], [Name], [CreatedBy], [CreatedDate]) VALUES (0, @value, 'system', GETDATE());", domain & "\jdoe")
        Dim delete = Form("X-HTTP-Method-Override", "DELETE", "ids[0]", id)
        Assert.Equal("{""requiresConfirmation"":true}", App.Request("/Manage/ActiveDirectory/DeleteDomain", delete, App.SignIn()).Body)
        Assert.Equal(HttpStatusCode.OK, App.Request("/Manage/ActiveDirectory/DeleteDomain", delete & "&confirmed=true", App.SignIn()).StatusCode)
        Assert.DoesNotContain(domain, Rows("/Manage/ActiveDirectory/Index"))
    End Sub

    ''' <summary>
    ''' A copy of the built-in Default theme saved in the theme editor as it loads, made dark: the copy keeps the Default theme's
    ''' colours, which a new database seeds as the theme colours' own values.
    ''' </summary>
    <Fact>
    Public Sub ACopyOfTheDefaultThemeIsSavedInTheThemeEditor()
        Dim name = "Dusk " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim defaultId = Match(App.Request("/Manage/Theme/List", Nothing, App.SignIn()).Body, """Id"":""([^""]+)"",""Name"":""Default""")
        Dim id = Match(App.Request("/Manage/Theme/CopyTheme", Form("themeId", defaultId, "themeName", name), App.SignIn()).Body, "{""id"":""([^""]+)""}")

        Dim loaded = PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""LorroZa.Web.Manage.Modules.Themes.ThemeArbiter"",""ID"":""" & id & """}}").Body
        Dim context = Match(loaded, "^{""Initialized"":true,""Context"":(.+),""Initializers"":")
        Dim saved = PostJson("/Hub/Target/Save", "{""context"":" & context.Replace("""IsDark"":false,""IsDefault""", """IsDark"":true,""IsDefault""") & "}")
        Assert.Equal(HttpStatusCode.OK, saved.StatusCode)
        Assert.Equal("accent:var(--brand-2);primary:var(--brand-1);", Sql("SELECT [ColorValues] FROM [dbo].[Theme] WHERE [Name] = @value AND [IsDark] = 1;", name))
    End Sub

    ''' <summary>A second rule script of a name is refused on the name in the rule script editor.</summary>
    <Fact>
    Public Sub ARuleScriptOfATakenNameIsRefusedOnTheName()
        Const Arbiter = "{""Type"":""LorroZa.Web.Manage.Modules.Rules.RuleScriptArbiter""}"
        Dim script = "{""Binding"":""LorroZa.Web.Manage.Modules.Rules.RuleScriptGeneralFeature"",""Name"":""Check" & Guid.NewGuid().ToString("N").Substring(0, 8) & """}"
        Assert.Equal(HttpStatusCode.OK, PostJson("/Hub/Target/Save", Context(Arbiter, script)).StatusCode)
        Assert.Equal("Name", RefusedOn(Arbiter, script))
    End Sub

    ''' <summary>A tag expression that does not parse is refused on its text in the expression editor.</summary>
    <Fact>
    Public Sub AnExpressionThatDoesNotParseIsRefusedOnItsText()
        Const Tags = "LorroZa.Web.Manage.Modules.Tags."
        Assert.Equal("Text", RefusedOn("{""Type"":""" & Tags & "ExpressionArbiter""}", "{""Binding"":""" & Tags & "ExpressionGeneralFeature"",""Name"":""Urgent"",""Text"":""urgent and (""}"))
    End Sub

    ''' <summary>A process decision saved without a name is refused on the name in the decision editor.</summary>
    <Fact>
    Public Sub AProcessDecisionWithoutANameIsRefusedOnTheName()
        Const Process = "LorroZa.Web.Manage.Modules.Process."
        Dim saved = PostJson("/Hub/Target/Save", Context("{""Type"":""" & Process & "ProcessArbiter""}", "{""Binding"":""" & Process & "ProcessGeneralFeature"",""Name"":""Orders"",""Type"":1,""IsActive"":true}"))
        Dim node = Match(saved.Body, """Id"":(\d+)")
        For Each type In {"key", "stage", "decision"}
            node = Match(App.Request("/Manage/Process/AddNode", Form("Type", type, "ParentID", node, "Name", "New " & type, "Icon", "GEAR.PNG"), App.SignIn()).Body, """ObjectId"":(\d+)")
        Next
        Assert.Equal("Name", RefusedOn("{""Type"":""" & Process & "ProcessDecisionArbiter"",""ID"":" & node & "}", "{""Binding"":""" & Process & "ProcessDecisionFeature"",""Name"":""""}"))
    End Sub

    ''' <summary>A web resource file renamed to a name without an extension is refused on the name in the file editor.</summary>
    <Fact>
    Public Sub AResourceFileRenamedWithoutAnExtensionIsRefusedOnTheName()
        Dim name = "site-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim id = Match(App.Request("/Manage/Resources/AddTextFile", Form("file.Name", name & ".css", "file.Content", "body{}", "fileMode", "Fail"), App.SignIn()).Body, """id"":""([^""]+)""")
        Assert.Equal("Name", RefusedOn("{""Type"":""LorroZa.Web.Manage.Modules.Resources.FileArbiter"",""ID"":""" & id & """}",
                                       "{""Binding"":""LorroZa.Web.Manage.Modules.Resources.FileGeneralFeature"",""Name"":""" & name & """}"))
    End Sub

    ''' <summary>A web resource folder renamed to a name that holds a slash is refused on the name in the folder editor.</summary>
    <Fact>
    Public Sub AResourceFolderRenamedToAnInvalidNameIsRefusedOnTheName()
        Dim name = "img-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim id = Match(App.Request("/Manage/Resources/AddFolder", Form("Name", name), App.SignIn()).Body, """ID"":""([^""]+)""")
        Assert.Equal("Name", RefusedOn("{""Type"":""LorroZa.Web.Manage.Modules.Resources.FolderArbiter"",""ID"":""" & id & """}",
                                       "{""Binding"":""LorroZa.Web.Manage.Modules.Resources.FolderGeneralFeature"",""Name"":""" & name & "/old""}"))
    End Sub

    ''' <summary>Licensing settings with an interval of zero are refused on the interval in the licensing editor.</summary>
    <Fact>
    Public Sub LicensingSettingsWithoutAnIntervalAreRefusedOnTheInterval()
        Const Licensing = "LorroZa.Web.Manage.Modules.Licensing."
        Assert.Equal("Interval", RefusedOn("{""Type"":""" & Licensing & "LicensingArbiter""}", "{""Binding"":""" & Licensing & "LicensingSettingsFeature"",""Enabled"":true," &
                                           """ServerURL"":""http://127.0.0.1:8090/site/plugins/elixir/v1"",""Interval"":0,""NotifyOnError"":""admin"",""NotifyInterval"":60}"))
    End Sub

    ''' <summary>A yes/no column without its label is refused on the label in the column editor, and stores no column.</summary>
    <Fact>
    Public Sub AYesNoColumnWithoutALabelIsRefusedOnTheLabel()
        Dim extensionId = NewExtension("Deals" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Assert.Equal("Label", RefusedOn("{""Type"":""" & Extensions & "ColumnArbiter"",""Properties"":{""extensionId"":" & extensionId & "}}",
                                        "{""Binding"":""" & Extensions & "ColumnGeneralFeature"",""ColumnTypeId"":""boolean"",""Name"":""Paid"",""DatabaseName"":""Paid""}," &
                                        "{""Binding"":""" & Extensions & "ColumnBooleanFeature""}"))
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM [dbo].[Extension_Column] WHERE [ExtensionID] = @value;", extensionId)))
    End Sub

    ''' <summary>A selection list whose custom ID is no ID is refused on the custom ID in the list editor.</summary>
    <Fact>
    Public Sub ASelectionListWithAnInvalidCustomIdIsRefusedOnTheCustomId()
        Assert.Equal("CustomID", RefusedOn("{""Type"":""" & Extensions & "SelectionListArbiter""}",
                                           "{""Binding"":""" & Extensions & "SelectionListGeneralFeature"",""DataType"":0,""Name"":""Regions"",""CustomID"":""all regions""}"))
    End Sub

    Private Const Jobs As String = "LorroZa.Web.Manage.Modules.Jobs."

    ''' <summary>
    ''' An editor whose target the service refuses to load answers the service's refusal, not an empty editor: a setting
    ''' that doesn't exist, a user that no longer exists, and a job (the platform runs unlicensed).
    ''' </summary>
    <Fact>
    Public Sub AnEditorWhoseTargetTheServiceRefusesToLoadAnswersTheRefusal()
        Dim setting = PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""" & Settings & "SettingArbiter"",""ID"":""no.such.setting"",""TargetType"":""" & Settings & "StringSettingUIO""}}")
        Assert.Contains("Setting not found.", setting.Body)
        Dim user = PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""LorroZa.Web.Manage.Modules.Security.UserArbiter"",""ID"":999999}}")
        Assert.Contains("User account not found.", user.Body)
        Dim job = PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""" & Jobs & "JobArbiter"",""ID"":""" & Guid.NewGuid().ToString() & """}}")
        Assert.Contains("<p>Jobs module not licensed.</p>", job.Body)
    End Sub

    ''' <summary>A schedule made yearly on Feb 29 in the job editor, the Year of its one-time date kept, is answered back.</summary>
    <Fact>
    Public Sub AScheduleMadeYearlyOnFeb29IsAnsweredBack()
        Dim yearly = PostJson("/Hub/Target/Refresh", Context("{""Type"":""" & Jobs & "JobArbiter""}", "{""Binding"":""" & Jobs & "JobScheduleFeature"",""Recurrence"":1,""Year"":2025,""Month"":2,""Day"":29,""Hour"":9}"))
        Assert.StartsWith("{""Initialized"":true,", yearly.Body)
    End Sub

    ''' <summary>The job settings' success and error notification templates are edited in the rich text editor.</summary>
    <Fact>
    Public Sub TheNotificationTemplatesAreEditedAsRichText()
        Dim settings = PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""" & Jobs & "JobSettingsArbiter""}}").Body
        For Each group In {"success", "errors"}
            Assert.Matches("""" & group & """:\[{[^\]]*""Script"":""LorroZa.Web.UI.FeatureSets.Editors.Macro.RichTextEditor""", settings)
        Next
    End Sub

End Class
