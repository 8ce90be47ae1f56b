''' <summary>
''' The generic editor as the administrator's browser reaches it: targets edited and saved through /Hub/Target, the
''' featured objects' properties dialogs and the Manage area's module list, each result read back through the application.
''' </summary>
Partial Public Class WebAppTests

    Private Const Folders As String = "LorroZa.Web.Manage.Modules.ExplorerModel."
    Private Const Settings As String = "LorroZa.Web.Manage.Modules.Settings."

    ''' <summary>
    ''' A JSON post as the editors send it, signed in as the administrator.
    ''' </summary>
    Private Function PostJson(path As String, json As String) As WebApp.Response
        Return App.Request(path, json, App.SignIn(), "application/json")
    End Function

    ''' <summary>
    ''' The posted target context: the arbiter and one group's one feature.
    ''' </summary>
    Private Shared Function Context(arbiter As String, feature As String) As String
        Return "{""context"":{""Arbiter"":" & arbiter & ",""FeatureSet"":{""Groups"":[{""ID"":""general"",""Features"":[" & feature & "]}]}}}"
    End Function

    <Fact>
    Public Sub ModuleListNamesEachModuleRouteOnce()
        Dim modules = App.Request("/Manage/Modules/Load", Nothing, App.SignIn())
        Assert.Equal(HttpStatusCode.OK, modules.StatusCode)
        Assert.StartsWith("{""modules"":{", modules.Body)
        Assert.Contains("""Route"":""#/module/resources-editor""", modules.Body)
    End Sub

    <Fact>
    Public Sub AFolderCreatedInTheEditorIsStoredUnderItsParent()
        Dim save = PostJson("/Hub/Target/Save", Context("{""Type"":""" & Folders & "ExplorerFolderArbiter"",""Properties"":{""parentId"":1}}",
                                                        "{""Binding"":""" & Folders & "ExplorerFolderGeneral"",""Name"":""Invoices"",""Active"":true}"))
        Assert.Equal(HttpStatusCode.OK, save.StatusCode)
        Assert.Matches("^{""Target"":{""Id"":\d+,""ParentId"":1,", save.Body)
        Assert.Contains("""FolderName"":""Invoices""", App.Request("/Manage/Expressions/GetFolderExpressions?entityTypeId=1", Nothing, App.SignIn()).Body)
    End Sub

    ''' <summary>
    ''' The service's refusal is answered as a rule violation is: on the field whose feature maps its code, else on
    ''' none, once.
    ''' </summary>
    <Fact>
    Public Sub ARefusedSaveAnswersTheRefusal()
        Dim script = PostJson("/Hub/Target/Save", Context("{""Type"":""LorroZa.Web.Manage.Modules.Rules.RuleScriptArbiter""}",
                                                          "{""Binding"":""LorroZa.Web.Manage.Modules.Rules.RuleScriptGeneralFeature"",""Name"":""""}"))
        Assert.Equal(HttpStatusCode.BadRequest, script.StatusCode)
        Assert.Equal("[{""key"":"""",""message"":""Rule name required.""}]", script.Body)

        Dim folder = PostJson("/Hub/Target/Save", Context("{""Type"":""" & Folders & "ExplorerFolderArbiter"",""Properties"":{""parentId"":1}}",
                                                          "{""Binding"":""" & Folders & "ExplorerFolderGeneral"",""Name"":""""}"))
        Assert.Equal(HttpStatusCode.BadRequest, folder.StatusCode)
        Assert.Equal("[{""key"":""context.FeatureSet.Groups[0].Features[0].Name"",""message"":""Name is required.""}]", folder.Body)
    End Sub

    ''' <summary>
    ''' A refused service operation keeps nothing it wrote, while the request goes on to answer the refusal: a new theme
    ''' made the default clears the Default theme's flag, then is refused for its colours (a new theme has none).
    ''' </summary>
    <Fact>
    Public Sub ARefusedSaveKeepsNothingItWrote()
        Const Themes As String = "LorroZa.Web.Manage.Modules.Themes."
        Dim save = PostJson("/Hub/Target/Save", Context("{""Type"":""" & Themes & "ThemeArbiter""}",
                                                        "{""Binding"":""" & Themes & "GeneralFeature"",""Name"":""Night"",""EditorTheme"":""default"",""IsDefault"":true}"))
        Assert.Equal("[{""key"":"""",""message"":""Theme color required.""}]", save.Body)
        Assert.True(CBool(Sql("SELECT [IsDefault] FROM [dbo].[Theme] WHERE [Name] = @value;", "Default")))
    End Sub

    ''' <summary>
    ''' A whole-number setting is saved through its editor, and a list setting offers its choices.
    ''' </summary>
    <Fact>
    Public Sub SettingsAreEditedThroughTheirEditors()
        Dim save = PostJson("/Hub/Target/Save", Context("{""Type"":""" & Settings & "SettingArbiter"",""ID"":""chart.max.series"",""TargetType"":""" & Settings & "IntegerSettingUIO""}",
                                                        "{""Binding"":""" & Settings & "IntegerSettingFeature"",""Value"":12}"))
        Assert.Equal(HttpStatusCode.OK, save.StatusCode)
        Assert.Equal("12", App.Setting("chart.max.series"))

        Dim edit = PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""" & Settings & "SettingArbiter"",""ID"":""security.registration.mode"",""TargetType"":""" & Settings & "ListSettingUIO""}}")
        Assert.Equal(HttpStatusCode.OK, edit.StatusCode)
        Assert.Contains("""Values"":[{""Key"":""Disabled"",""Value"":""Disabled""},{""Key"":""RequiresApproval"",""Value"":""Requires Approval""},{""Key"":""Enabled"",""Value"":""Enabled""}]", edit.Body)
    End Sub

    ''' <summary>
    ''' A setting's context as its editor answered it, with only the value changed, is saved: the editor that the
    ''' context carries is not bound back.
    ''' </summary>
    <Fact>
    Public Sub ASettingPostedBackFromItsEditorIsSaved()
        Dim edit = PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""" & Settings & "SettingArbiter"",""ID"":""support.url"",""TargetType"":""" & Settings & "StringSettingUIO""}}").Body
        Assert.Contains("""Editor"":{", edit)
        SaveDialog(edit.Replace("""Value"":null,""IsReadOnly""", """Value"":""https://support.example.test"",""IsReadOnly"""))
        Assert.Equal("https://support.example.test", App.Setting("support.url"))
    End Sub

    ''' <summary>
    ''' An existing entity's properties dialog, posted back as Target/Edit answered it with its name changed, stores the
    ''' name: the entity type made in the editor, its properties form given a name field in the designer, and the entity
    ''' made through the same dialog.
    ''' </summary>
    <Fact>
    Public Sub AnEntitysPropertiesAreSavedThroughItsDialog()
        Const Types As String = "LorroZa.Web.Manage.Modules.EntityTypes."
        Const Dialog As String = "{""arbiter"":{""Type"":""LorroZa.Web.Shared.Modules.Entities.EntityDialogArbiter"",""Properties"":{"
        Dim entityType = PostJson("/Hub/Target/Save", Context("{""Type"":""" & Types & "EntityTypeArbiter""}", "{""Binding"":""" & Types & "EntityTypeGeneralFeature"",""Name"":""Supplier"",""CustomID"":""supplier." &
                                                        Guid.NewGuid().ToString("N") & """,""Icon"":""DOCUMENT.PNG"",""IsRoot"":true}"))
        Dim typeId = Match(entityType.Body, """ID"":(\d+)")
        Dim canvasId = Match(PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""" & Types & "EntityTypeArbiter"",""ID"":" & typeId & "}}").Body, """PropertiesCanvasId"":""([^""]+)""")
        Dim form = App.Request("/Manage/Canvas/Canvas/LoadDocument?documentId=" & canvasId, Nothing, App.SignIn()).Body
        PostJson("/Manage/Canvas/Canvas/SaveDocument", "{""document"":" & form.Replace("""Elements"":[]", """Elements"":[{""Binding"":""LorroZa.Web.UI.Canvas.Elements.Forms.EntityNameField"",""ComponentID"":""" & Guid.NewGuid().ToString() & """}]") & "}")
        App.Request("/Manage/Canvas/Canvas/CommitDocument?documentId=" & canvasId, "", App.SignIn())
        Dim created = SaveDialog(PostJson("/Hub/Target/Edit", Dialog & """entityTypeId"":" & typeId & "}}}").Body)
        Dim entityId = Match(created, """scriptResponse"":{""Document"":null,""EntityId"":(\d+)")

        Dim saved = SaveDialog(PostJson("/Hub/Target/Edit", Dialog & """entityId"":" & entityId & "}}}").Body.Replace("""Value"":""New Supplier""", """Value"":""Initech"""))
        Assert.Contains("""dialogTitle"":""Edit | Initech""", saved)
        Assert.Contains("""Value"":""Initech""", PostJson("/Hub/Target/Edit", Dialog & """entityId"":" & entityId & "}}}").Body)
    End Sub

    ''' <summary>
    ''' The context that Target/Edit answered, posted to Target/Save as the dialogs post it back.
    ''' </summary>
    Private Function SaveDialog(edit As String) As String
        Dim start = edit.IndexOf("""Context"":") + """Context"":".Length
        Dim save = PostJson("/Hub/Target/Save", "{""context"":" & edit.Substring(start, edit.IndexOf(",""Initializers"":") - start) & "}")
        Assert.Equal(HttpStatusCode.OK, save.StatusCode)
        Assert.StartsWith("{""Target"":", save.Body)
        Return save.Body
    End Function

    ''' <summary>
    ''' The settings list shows a setting's value: its default, then the value saved through its editor.
    ''' </summary>
    <Fact>
    Public Sub TheSettingsListShowsEachSettingsValue()
        Const Row = """ObjectId"":""core.query.export.maxrows""[^}]*""Value"":"
        Assert.Matches(Row & """10000""", Rows("/Manage/Settings/Index"))
        PostJson("/Hub/Target/Save", Context("{""Type"":""" & Settings & "SettingArbiter"",""ID"":""core.query.export.maxrows"",""TargetType"":""" & Settings & "IntegerSettingUIO""}",
                                             "{""Binding"":""" & Settings & "IntegerSettingFeature"",""Value"":20000}"))
        Assert.Matches(Row & """20000""", Rows("/Manage/Settings/Index"))
    End Sub

    ''' <summary>
    ''' A folder's properties dialog opens with its configured features, and the posted dialog is saved.
    ''' </summary>
    <Fact>
    Public Sub AFoldersPropertiesDialogOpensAndSaves()
        Dim dialog = App.Request("/Hub/ExplorerFolder/Properties?id=1", Nothing, App.SignIn())
        Assert.Equal(HttpStatusCode.OK, dialog.StatusCode)
        Assert.Contains("value=""LorroZa.Models.ExplorerModel.Folders.FeatureGeneral""", dialog.Body)

        Dim save = App.Request("/Hub/ExplorerFolder/Properties", "FeaturedObject.TypeName=LorroZa.Core.Explorer.ExplorerFolder&FeaturedObject.ID=1" &
                               "&FeaturedObject.Features[0].Binding=LorroZa.Models.ExplorerModel.Folders.FeatureGeneral&FeaturedObject.Features[0].Data.Name=File" &
                               "&FeaturedObject.Features[0].Data.Icon=file&FeaturedObject.Features[0].Data.IsActive=true&FeaturedObject.Features[0].Data.Description=Every+file", App.SignIn())
        Assert.Equal(HttpStatusCode.OK, save.StatusCode)
        Assert.StartsWith("{""general"":{", save.Body)
        Dim folder = PostJson("/Hub/Target/Edit", "{""arbiter"":{""Type"":""" & Folders & "ExplorerFolderArbiter"",""ID"":1}}")
        Assert.Contains("""Name"":""File"",""Description"":""Every file""", folder.Body)
    End Sub

    ''' <summary>
    ''' The Hub's process designer: a key added to a new process, and its properties dialog's form, posted where it
    ''' points, renames the key.
    ''' </summary>
    <Fact>
    Public Sub AProcessKeyIsRenamedThroughItsPropertiesDialog()
        Const Process As String = "LorroZa.Web.Manage.Modules.Process."
        Dim cookies = App.SignIn()
        Dim saved = PostJson("/Hub/Target/Save", Context("{""Type"":""" & Process & "ProcessArbiter""}",
                                                         "{""Binding"":""" & Process & "ProcessGeneralFeature"",""Name"":""Intake"",""Type"":1,""IsActive"":true}"))
        Dim processId = Match(saved.Body, """Id"":(\d+)")
        Dim key = App.Request("/Hub/ProcessNode/New", "processId=" & processId, cookies)
        Dim keyId = Match(key.Body, """ID"":(\d+)")

        Dim dialog = App.Request("/Hub/ProcessNode/Properties?id=" & keyId, Nothing, cookies)
        Dim action = Match(dialog.Body, "<form action=""([^""]+)""")
        Assert.Equal(WebApp.VirtualDirectory & "/Hub/ProcessNode/Properties", action)
        Dim save = App.Request(action.Substring(WebApp.VirtualDirectory.Length), "FeaturedObject.TypeName=LorroZa.Core.Processes.ProcessNode&FeaturedObject.ID=" & keyId &
                               "&FeaturedObject.Features[0].Binding=LorroZa.Models.Processes.ProcessNodes.FeatureGeneral&FeaturedObject.Features[0].NodeClass=ProcessKey" &
                               "&FeaturedObject.Features[0].Data.Name=Triage&FeaturedObject.Features[0].Data.Icon=GEAR.PNG", cookies)
        Assert.Equal(HttpStatusCode.OK, save.StatusCode)
        Assert.Contains("""Name"":""Triage""", App.Request("/Manage/Process/GetNodes?processId=" & processId & "&nodeType=Process", Nothing, cookies).Body)
    End Sub

End Class
