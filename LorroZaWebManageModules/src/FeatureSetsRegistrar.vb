''' <summary>
''' Builds the editor configuration for the management module. It registers one feature set per
''' editable type with the shared UI.FeatureSets.Configuration.Current object, all inside the single
''' overridden Register method. Every block follows the same path: RegisterFeatureSet returns a set,
''' modules are appended to that set's Modules collection, and RegisterGroup creates keyed, labelled
''' groups whose With blocks call RegisterFeature for each feature type in the order written. Every
''' set gets a FeatureSets.AdministratorsOnly module, and most canvas element sets get a
''' UI.Canvas.Modules.DynamicsModule ahead of it. All state goes into the shared configuration, and
''' each local only holds the set returned for its own block.
''' </summary>
Public Class FeatureSetsRegistrar
  Inherits UI.FeatureSets.FeatureSetRegistrar

#Region " Registration "

  ''' <summary>
  ''' The override keeps no fields and writes everything through Configuration.Current. The blocks
  ''' read nothing from each other, so adding a type means copying one block: register the set, add
  ''' AdministratorsOnly, optionally add DynamicsModule and a CategoryOrder, then open groups. The
  ''' set returned by RegisterFeatureSet is kept in a local so that the Modules and RegisterGroup
  ''' calls that follow go to that same object.
  ''' </summary>
  Public Overrides Sub Register()

    ' Entity Types
    Dim type = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.EntityTypes.EntityTypeUIO))
    ' AdministratorsOnly is appended to every feature set in this method with no exception, each
    ' time as a new instance, so no module object is shared between two sets. A new block should
    ' add it too, to match all the others.
    type.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The four names are passed in the order written, and this array is the only ordering input
    ' given to CategoryOrder. "Security" is third here even though EntityTypeSecurityFeature is
    ' registered second in the group below. The array and the registration sequence are separate
    ' inputs, and one does not set the other.
    type.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({"General", "Behavior", "Security", "User Interface"}))
    ' RegisterGroup takes a key and then a label. The key "general" is reused across most sets,
    ' each time on a different set object. Within any one set in this method no key appears twice;
    ' this set uses "general" and "user-permissions".
    With type.RegisterGroup("general", "General")
      ' Both features share one group and are registered in this sequence, because RegisterFeature
      ' is called on the object that RegisterGroup returned and that the With block holds.
      .RegisterFeature(GetType(EntityTypes.EntityTypeGeneralFeature))
      .RegisterFeature(GetType(EntityTypes.EntityTypeSecurityFeature))
    End With
    ' This group passes a third argument, a new MacroEditorAssembler, while "general" above passes
    ' none. Many of the earlier sets use the two-argument form, and most later sets always pass
    ' either a MacroEditorAssembler or a MicroEditorAssembler.
    With type.RegisterGroup("user-permissions", "Permissions", New UI.FeatureSets.MacroEditorAssembler())
      ' The access control feature sits in its own group rather than joining "general", so it is
      ' the only feature handed to the MacroEditorAssembler created on the line above.
      .RegisterFeature(GetType(EntityTypes.EntityTypeAccessControlFeature))
    End With

    ' Explorer Folders
    Dim folder = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(ExplorerModel.ExplorerFolderUIO))
    ' Same module pair and order as the entity type set: AdministratorsOnly first, then the
    ' category list.
    folder.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' Four category names for the folder set, in display sequence. "Display and Visibility" comes
    ' second here, while the entity type set has no such entry.
    folder.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "General",
       "Display and Visibility",
       "Behavior",
       "User Interface"
      }))
    ' All eight folder features share the single "general" group with no assembler argument. That
    ' is the same count as the column set's "general" group further down, which is also registered
    ' without an assembler.
    With folder.RegisterGroup("general", "General")
      ' From here the generic RegisterFeature(Of T)() form is used instead of
      ' RegisterFeature(GetType(T)). The method mixes both forms, sometimes within one set, as in
      ' the button set, so either form works when a feature is added.
      .RegisterFeature(Of ExplorerModel.ExplorerFolderGeneral)()
      .RegisterFeature(Of ExplorerModel.ExplorerFolderCanvas)()
      .RegisterFeature(Of ExplorerModel.ExplorerFolderContentList)()
      .RegisterFeature(Of ExplorerModel.ExplorerFolderCustomUrl)()
      .RegisterFeature(Of ExplorerModel.ExplorerFolderListData)()
      .RegisterFeature(Of ExplorerModel.ExplorerFolderHtmlTemplate)()
      .RegisterFeature(Of ExplorerModel.ExplorerFolderDocumentExplorer)()
      .RegisterFeature(Of ExplorerModel.ExplorerFolderDocumentFolder)()
    End With

    ' Reports
    Dim report = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Reports.ReportUIO))
    ' The report set follows the common shape: AdministratorsOnly, a CategoryOrder, then one group
    ' holding one feature.
    report.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' A one-entry list still goes through CategoryOrder. Sets with no category list at all, such
    ' as the setting sets below, simply leave out this Add call.
    report.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General"
    }))
    With report.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Reports.ReportGeneralFeature))
    End With

    ' Users
    Dim user = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Security.UserUIO))
    ' Users and groups are built the same way: a "general" group with no assembler, then a
    ' "membership" group with its own MacroEditorAssembler.
    user.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The user set lists "General" and "Status", while the group set below lists only "General".
    user.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
      "Status"
    }))
    With user.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Security.UserGeneralFeature))
    End With
    ' The key "membership" and label "Group Membership" appear in both the user set and the group
    ' set. Each call is made on its own set and creates its own assembler instance, with a
    ' different feature type in each.
    With user.RegisterGroup("membership", "Group Membership", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Security.UserMembershipFeature))
    End With

    ' Groups
    Dim group = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Security.GroupUIO))
    group.Modules.Add(New FeatureSets.AdministratorsOnly())
    group.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General"
    }))
    With group.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Security.GroupGeneralFeature))
    End With
    ' This mirrors the user membership group, but the feature registered is
    ' GroupMembershipFeature.
    With group.RegisterGroup("membership", "Group Membership", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Security.GroupMembershipFeature))
    End With

    ' Mail Servers
    Dim server = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Mail.MailServerUIO))
    server.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The mail server list has no "General" entry. None of its three names equals the group label
    ' "Mail Server Settings", so these are category names, independent of group labels.
    server.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Connection",
      "Credentials",
      "Message"
    }))
    ' The key stays "general" while the label changes. Keys and labels are set independently
    ' throughout: the chart set, for example, has the key "caching" with the label "Settings".
    With server.RegisterGroup("general", "Mail Server Settings")
      .RegisterFeature(GetType(Mail.MailServerGeneralFeature))
    End With

    ' Settings
    Dim booleanSetting = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.BooleanSettingUIO))
    ' The four setting sets (boolean, string, integer, list) skip CategoryOrder and each register
    ' one "general" group built by a MacroEditorAssembler that holds a single feature.
    booleanSetting.Modules.Add(New FeatureSets.AdministratorsOnly())
    With booleanSetting.RegisterGroup("general", "General", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Settings.BooleanSettingFeature))
    End With
    ' Same three-call shape as the boolean setting set. Only the UIO type and the feature type
    ' differ, and the integer and list setting sets that follow match it as well.
    Dim stringSetting = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.StringSettingUIO))
    stringSetting.Modules.Add(New FeatureSets.AdministratorsOnly())
    With stringSetting.RegisterGroup("general", "General", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Settings.StringSettingFeature))
    End With
    Dim integerSetting = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.IntegerSettingUIO))
    integerSetting.Modules.Add(New FeatureSets.AdministratorsOnly())
    With integerSetting.RegisterGroup("general", "General", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Settings.IntegerSettingFeature))
    End With
    Dim listSetting = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.ListSettingUIO))
    listSetting.Modules.Add(New FeatureSets.AdministratorsOnly())
    With listSetting.RegisterGroup("general", "General", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Settings.ListSettingFeature))
    End With

    ' Markup Settings
    Dim markup = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.MarkupSettingUIO))
    ' The markup, email and home page setting sets all use the key "contentEditor", the label
    ' "Content Editor" and a MacroEditorAssembler, each with one editor feature and no
    ' CategoryOrder.
    markup.Modules.Add(New FeatureSets.AdministratorsOnly())
    With markup.RegisterGroup("contentEditor", "Content Editor", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Settings.MarkupEditorFeature))
    End With

    ' Email Notification Settings
    Dim email = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.EmailSettingUIO))
    email.Modules.Add(New FeatureSets.AdministratorsOnly())
    With email.RegisterGroup("contentEditor", "Content Editor", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Settings.EmailEditorFeature))
    End With

    ' Home Page Settings
    Dim homePageSetting = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.HomePageSettingUIO))
    homePageSetting.Modules.Add(New FeatureSets.AdministratorsOnly())
    With homePageSetting.RegisterGroup("contentEditor", "Content Editor", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Settings.HomePageEditorFeature))
    End With

    ' Password Policy
    Dim passwordPolicy = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Security.PasswordPolicyUIO))
    ' Password policy, statistics, system flags, repository and login theme share one shape: no
    ' CategoryOrder, and one group with no assembler whose label names the type being edited.
    passwordPolicy.Modules.Add(New FeatureSets.AdministratorsOnly())
    With passwordPolicy.RegisterGroup("general", "Password Policy")
      .RegisterFeature(GetType(Security.PasswordPolicyFeature))
    End With

    ' System 
    Dim statisticsSettings = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.StatisticsSettingsUIO))
    statisticsSettings.Modules.Add(New FeatureSets.AdministratorsOnly())
    With statisticsSettings.RegisterGroup("general", "Statistics Settings")
      .RegisterFeature(GetType(Settings.StatisticsSettingsFeature))
    End With
    Dim systemFlags = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Settings.SystemFlagsUIO))
    systemFlags.Modules.Add(New FeatureSets.AdministratorsOnly())
    With systemFlags.RegisterGroup("general", "System Flags")
      .RegisterFeature(GetType(Settings.SystemFlagsFeature))
    End With

    ' Storage Repository
    Dim repository = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Storage.RepositoryUIO))
    repository.Modules.Add(New FeatureSets.AdministratorsOnly())
    With repository.RegisterGroup("general", "Repository")
      .RegisterFeature(GetType(Storage.RepositoryFeature))
    End With

    ' Syncs 
    Dim syncSettings = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Security.SyncSettingsUIO))
    ' Five category names for a single feature. The order puts "Domain" and "Connection" ahead of
    ' "Options", "Groups" and "Users".
    syncSettings.Modules.Add(New FeatureSets.AdministratorsOnly())
    syncSettings.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Domain",
       "Connection",
       "Options",
       "Groups",
       "Users"
      }))
    ' The key is "general" but the label is "Active Directory Settings", another case where key
    ' and label differ.
    With syncSettings.RegisterGroup("general", "Active Directory Settings")
      .RegisterFeature(GetType(Security.ActiveDirectoryFeature))
    End With

    ' Login Theme
    Dim loginTheme = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Framework.LoginThemeUIO))
    ' The set is keyed on a type from [Shared].Modules.Framework, while its feature comes from the
    ' local Settings namespace. The square brackets are needed because Shared is a Visual Basic
    ' keyword.
    loginTheme.Modules.Add(New FeatureSets.AdministratorsOnly())
    With loginTheme.RegisterGroup("general", "Login Theme")
      .RegisterFeature(GetType(Settings.LoginThemeFeature))
    End With

    ' Views
    Dim view = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Views.ViewUIO))
    view.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The view set lists "Miscellaneous" after "Behavior"; the file metadata set and the rule
    ' script set also end their lists with "Miscellaneous".
    view.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "General",
       "Behavior",
       "Miscellaneous"
      }))
    ' Groups are registered in the order written, so "designer" with its MacroEditorAssembler
    ' comes before "general" in this set. Most other sets register "general" first.
    With view.RegisterGroup("designer", "Designer", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(Views.ViewDesignFeature))
    End With
    With view.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Views.ViewGeneralFeature))
    End With

    ' The search group set has no header comment of its own and no CategoryOrder. It belongs with
    ' the view set above and uses the same "general" key and label, with no assembler.
    Dim searchGroup = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Views.SearchGroupUIO))
    searchGroup.Modules.Add(New FeatureSets.AdministratorsOnly())
    With searchGroup.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Views.SearchGroupGeneralFeature))
    End With

    ' Resources Folders
    Dim folderResource = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Resources.FolderUIO))
    ' The resource folder set uses only AdministratorsOnly and one assemblerless "general" group.
    folderResource.Modules.Add(New FeatureSets.AdministratorsOnly())
    With folderResource.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Resources.FolderGeneralFeature))
    End With

    ' Resources Files
    Dim fileMetadata = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Resources.FileMetadataUIO))
    fileMetadata.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' Resource files use the same three names in the same sequence as the view set above.
    fileMetadata.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "General",
       "Behavior",
       "Miscellaneous"
      }))
    With fileMetadata.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Resources.FileGeneralFeature))
    End With

    ' Rule Script Execution Events
    Dim scriptEvent = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Rules.RuleScriptUIO))
    ' Rule scripts list "Status" between "General" and "Miscellaneous"; the user set is the only
    ' other set here that lists "Status".
    scriptEvent.Modules.Add(New FeatureSets.AdministratorsOnly())
    scriptEvent.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "General",
       "Status",
       "Miscellaneous"
      }))
    With scriptEvent.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Rules.RuleScriptGeneralFeature))
    End With

    ' Script Event Tags
    Dim scriptEventTag = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Rules.RuleScriptTagUIO))
    scriptEventTag.Modules.Add(New FeatureSets.AdministratorsOnly())
    scriptEventTag.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General"
    }))
    With scriptEventTag.RegisterGroup("general", "General")
      .RegisterFeature(GetType(Rules.RuleScriptTagGeneralFeature))
    End With


    ' Events
    Dim eventSet = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Events.EventUIO))
    eventSet.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The event set lists "HTTP" and "Content" after "General".
    eventSet.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "General",
       "HTTP",
       "Content"
      }))
    With eventSet.RegisterGroup("general", "General")
      .RegisterFeature(Of Events.EventGeneralFeature)()
    End With
    ' Event details go into a separate "detail" group with a MacroEditorAssembler, while the
    ' general event feature stays in the assemblerless "general" group.
    With eventSet.RegisterGroup("detail", "Detail", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Events.EventDetailFeature)()
    End With

    ' Extensions
    Dim extension = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Extensions.ExtensionUIO))
    extension.Modules.Add(New FeatureSets.AdministratorsOnly())
    extension.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General"
    }))
    With extension.RegisterGroup("general", "General")
      .RegisterFeature(Of Extensions.ExtensionGeneralFeature)()
    End With

    ' Columns (Mandatory Attributes)
    Dim column = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Extensions.ColumnUIO))
    column.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' Seven category names for eight features. "Boolean Settings" is second in this list while
    ' ColumnBooleanFeature is registered sixth below, so the two sequences are set independently.
    column.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
      "Boolean Settings",
      "List Information",
      "Selection Dialog",
      "Constraints",
      "Formatting",
      "Records"
    }))
    ' Eight column features registered in the order written, with no assembler argument.
    With column.RegisterGroup("general", "General")
      .RegisterFeature(Of Extensions.ColumnGeneralFeature)()
      .RegisterFeature(Of Extensions.ColumnMinMaxFeature)()
      .RegisterFeature(Of Extensions.ColumnViewFeature)()
      .RegisterFeature(Of Extensions.ColumnListFeature)()
      .RegisterFeature(Of Extensions.ColumnRecordsFeature)()
      .RegisterFeature(Of Extensions.ColumnBooleanFeature)()
      .RegisterFeature(Of Extensions.ColumnFormatFeature)()
      .RegisterFeature(Of Extensions.ColumnDecimalFeature)()
    End With
    ' Three further column groups follow ("tooltip", "formusage", "search"). Each gets its own new
    ' MacroEditorAssembler and holds exactly one feature.
    With column.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Extensions.ColumnToolTipFeature)()
    End With
    With column.RegisterGroup("formusage", "Forms", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Extensions.ColumnFormUsageFeature)()
    End With
    With column.RegisterGroup("search", "Search Groups", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Extensions.ColumnSearchGroupsFeature)()
    End With

    ' Selection Lists (Mandatory Attributes)
    Dim selectionList = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Extensions.SelectionListUIO))
    selectionList.Modules.Add(New FeatureSets.AdministratorsOnly())
    selectionList.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General"
    }))
    ' The selection list group registers two features, the general one first and the constraints
    ' one second.
    With selectionList.RegisterGroup("general", "General")
      .RegisterFeature(Of Extensions.SelectionListGeneralFeature)()
      .RegisterFeature(Of Extensions.SelectionListConstraintsFeature)()
    End With

    ' Selection List Items (Mandatory Attributes)
    Dim selectionListItem = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Extensions.SelectionListItemUIO))
    selectionListItem.Modules.Add(New FeatureSets.AdministratorsOnly())
    selectionListItem.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General"
    }))
    With selectionListItem.RegisterGroup("general", "General")
      .RegisterFeature(Of Extensions.SelectionListItemGeneralFeature)()
    End With

    ' Document Types
    Dim documentType = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.DocumentTypes.DocumentTypeUIO))
    ' The set is keyed on [Shared].Modules.DocumentTypes.DocumentTypeUIO, while its feature comes
    ' from the local DocumentTypes namespace. The same split shows up for entity types, themes and
    ' processes.
    documentType.Modules.Add(New FeatureSets.AdministratorsOnly())
    documentType.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
      "Behavior"
    }))
    With documentType.RegisterGroup("general", "General")
      .RegisterFeature(Of DocumentTypes.DocumentTypeGeneralFeature)()
    End With

    ' Tags (Mandatory Attributes)
    Dim tag = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Tags.TagUIO))
    tag.Modules.Add(New FeatureSets.AdministratorsOnly())
    tag.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
      "Behavior"
    }))
    With tag.RegisterGroup("general", "General")
      .RegisterFeature(Of Tags.TagGeneralFeature)()
    End With

    ' Calculated Fields
    Dim formula = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Tags.ExpressionUIO))
    ' Calculated fields are registered on Tags.ExpressionUIO and use the same two category names
    ' as the tag set. Their "general" group, however, gets a MacroEditorAssembler, where the tag
    ' set's "general" group has none.
    formula.Modules.Add(New FeatureSets.AdministratorsOnly())
    formula.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
      "Behavior"
    }))
    With formula.RegisterGroup("general", "General", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Tags.ExpressionGeneralFeature)()
    End With

    ' Documents
    Dim document = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Document))
    ' DynamicsModule is added before AdministratorsOnly. Every other set that has a DynamicsModule
    ' also adds it as the first module.
    document.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    document.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' DocumentModule is added only to the document set. It comes third, after DynamicsModule and
    ' AdministratorsOnly, and this set has no CategoryOrder.
    document.Modules.Add(New UI.Canvas.DocumentModule())
    With document.RegisterGroup("general", "General")
      .RegisterFeature(GetType(UI.Canvas.DocumentGeneral))
    End With

    ' Canvas Charts
    Dim chart = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Charts.Chart)()
    chart.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    chart.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' This array holds 25 category names, the longest list in the method. Axis-related names come
    ' in a fixed pattern of title, labels, line, major grid lines and minor grid lines, for the
    ' value axis first and the category axis second.
    chart.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Chart",
      "Context",
      "Caching",
      "Security",
      "Action Menu",
      "Information Bar",
      "Value Axis",
      "Chart Title",
      "Chart Area",
      "Plot Area",
      "Legend Area",
      "Legend Labels",
      "Series Appearance",
      "Series Labels",
      "Series Tooltips",
      "Value Axis Title",
      "Value Axis Labels",
      "Value Axis Line",
      "Value Axis Major Grid Lines",
      "Value Axis Minor Grid Lines",
      "Category Axis Title",
      "Category Axis Labels",
      "Category Axis Line",
      "Category Axis Major Grid Lines",
      "Category Axis Minor Grid Lines"
    }))
    ' The chart set gets nine groups, each with a distinct key. Seven of them hold a single
    ' feature under their own MacroEditorAssembler, and the last two, "caching" and "styles", take
    ' no assembler.
    With chart.RegisterGroup("chart", "Chart", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartGeneralFeature)()
    End With
    With chart.RegisterGroup("anchors", "Anchors", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartAnchorsFeature)()
    End With
    With chart.RegisterGroup("documents", "Documents", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartDocumentsFeature)()
    End With
    ' The key string "contraints" and the label "Constraints" are separate values, so any lookup
    ' by key must use the key exactly as written here.
    With chart.RegisterGroup("contraints", "Constraints", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartConstraintsFeature)()
    End With
    With chart.RegisterGroup("valuefields", "Values", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartValuesFeature)()
    End With
    With chart.RegisterGroup("legendfields", "Legend", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartLegendFeature)()
    End With
    With chart.RegisterGroup("categoryfields", "Categories", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartCategoriesFeature)()
    End With
    ' The group keyed "caching" is labelled "Settings" and holds ChartContextFeature together with
    ' ElementGeneral. ElementGeneral is registered in most canvas element sets, so changing that
    ' type affects all of them.
    With chart.RegisterGroup("caching", "Settings")
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartContextFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    ' Five style features share this group in the order written, starting with the chart styles
    ' and ending with the category axis styles.
    With chart.RegisterGroup("styles", "Styles")
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartStylesFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ChartLegendStyleFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.SeriesStyleFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ValueAxisStyleFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.CategoryAxisStyleFeature)()
    End With

    ' Value Fields
    Dim valueField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Charts.ValueField))
    ' The value, category and legend field sets are built the same way: the same modules, the same
    ' three category names, FieldFeature and FieldScalarFunctionFeature first in "general", and
    ' FieldFoundInFeature in "foundin". Only the third feature in "general" differs between them.
    valueField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    valueField.Modules.Add(New FeatureSets.AdministratorsOnly())
    valueField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
      "Column",
      "Functions"
    }))
    With valueField.RegisterGroup("general", "General")
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldScalarFunctionFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.ValueFieldGeneralFeature)()
    End With
    ' FieldFoundInFeature is registered in all three field sets, each time under a new
    ' MacroEditorAssembler.
    With valueField.RegisterGroup("foundin", "Found In", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldFoundInFeature)()
    End With

    ' Category Fields
    Dim categoryField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Charts.CategoryField))
    categoryField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    categoryField.Modules.Add(New FeatureSets.AdministratorsOnly())
    categoryField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
      "Column",
      "Functions"
    }))
    With categoryField.RegisterGroup("general", "General")
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldScalarFunctionFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.CategoryFieldFeature)()
    End With
    With categoryField.RegisterGroup("foundin", "Found In", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldFoundInFeature)()
    End With

    ' Legend Fields
    Dim legendField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Charts.LegendField))
    legendField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    legendField.Modules.Add(New FeatureSets.AdministratorsOnly())
    legendField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
      "Column",
      "Functions"
    }))
    With legendField.RegisterGroup("general", "General")
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldScalarFunctionFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Charts.LegendFieldFeature)()
    End With
    With legendField.RegisterGroup("foundin", "Found In", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Charts.FieldFoundInFeature)()
    End With

    ' Canvas Buttons
    Dim button = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Common.Button))
    button.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    button.Modules.Add(New FeatureSets.AdministratorsOnly())
    button.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
      "Behavior",
      "Default Style",
      "Active Style",
      "Hover Style",
      "Focus Style",
      "Inactive Style"
    }))
    ' The button set uses MicroEditorAssembler for "general" and "appearance" and
    ' MacroEditorAssembler for "tooltip". Each group gets its own assembler instance.
    With button.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.ButtonGeneralFeature))
      .RegisterFeature(GetType(UI.Canvas.ElementGeneral))
    End With
    With button.RegisterGroup("appearance", "Appearance", New UI.FeatureSets.MicroEditorAssembler())
      ' ButtonStylesFeature is a generic type closed here over Button. It is closed over
      ' FormButton and DecisionButton later, which gives three distinct feature types in three
      ' sets.
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.ButtonStylesFeature(Of UI.Canvas.Elements.Common.Button)))
    End With
    With button.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Common.ButtonTooltipFeature)()
    End With

    ' Canvas Images
    Dim image = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Common.Image))
    image.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    image.Modules.Add(New FeatureSets.AdministratorsOnly())
    image.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
      "Behavior",
      "Appearance"
    }))
    With image.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.ImageGeneralFeature))
      .RegisterFeature(GetType(UI.Canvas.ElementGeneral))
    End With
    With image.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Common.ImageTooltipFeature)()
    End With

    ' Canvas Hyperlinks
    Dim hyperlink = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Common.Hyperlink))
    hyperlink.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    ' In this set CategoryOrder is added before AdministratorsOnly, the reverse of the
    ' neighbouring sets. The Modules collection still ends up holding all three modules.
    hyperlink.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
      "Behavior",
      "Default Style",
      "Hover Style"
    }))
    hyperlink.Modules.Add(New FeatureSets.AdministratorsOnly())
    With hyperlink.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.HyperlinkGeneralFeature))
      .RegisterFeature(GetType(UI.Canvas.ElementGeneral))
    End With
    With hyperlink.RegisterGroup("appearance", "Appearance", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.HyperlinkStylesFeature))
    End With
    With hyperlink.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Common.HyperlinkTooltipFeature)()
    End With

    ' Canvas Markup
    Dim markupElement = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Common.Markup))
    markupElement.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    markupElement.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' Here the "markup" group is registered before CategoryOrder is added to Modules, so module
    ' and group calls are interleaved in this set, unlike most others.
    With markupElement.RegisterGroup("markup", "Markup", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.MarkupEditorFeature))
    End With
    markupElement.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
      "Behavior"
    }))
    With markupElement.RegisterGroup("general", "General")
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.MarkupStyleFeature))
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.MarkupBorderFeature))
      .RegisterFeature(GetType(UI.Canvas.ElementGeneral))
    End With

    ' Reports
    Dim reportElement = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Common.Report)()
    ' The canvas report element is a separate type from Reports.ReportUIO registered earlier. Its
    ' list starts with "Content" and "Caching" rather than "Display".
    reportElement.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    reportElement.Modules.Add(New FeatureSets.AdministratorsOnly())
    reportElement.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Content",
       "Caching",
       "Display",
       "Action Menu",
       "Information Bar"
      }))
    With reportElement.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Common.ReportFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Text
    Dim text = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Common.Text)()
    text.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    text.Modules.Add(New FeatureSets.AdministratorsOnly())
    text.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Alignment",
       "Padding"
      }))
    ' For the text element, the "editor" group with its MacroEditorAssembler is registered before
    ' the MicroEditorAssembler "general" group.
    With text.RegisterGroup("editor", "Editor", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Common.TextEditorFeature)()
    End With
    With text.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Common.TextFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Entity Icon Field
    Dim iconField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.EntityIconField)()
    iconField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    iconField.Modules.Add(New FeatureSets.AdministratorsOnly())
    iconField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({"Display", "Behavior"}))
    ' The icon, name, description and parent field sets register the same four features in
    ' "general", in the same order, plus one tooltip feature. Only the set type differs between
    ' them.
    With iconField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.BuiltInFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With iconField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Entity Name Field
    Dim primaryField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.EntityNameField)()
    primaryField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    primaryField.Modules.Add(New FeatureSets.AdministratorsOnly())
    primaryField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({"Display", "Behavior"}))
    With primaryField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.BuiltInFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With primaryField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Entity Description Field
    Dim descriptionField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.EntityDescriptionField)()
    descriptionField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    descriptionField.Modules.Add(New FeatureSets.AdministratorsOnly())
    descriptionField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({"Display", "Behavior"}))
    With descriptionField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.BuiltInFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With descriptionField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Parent Entity Field
    Dim entityParentField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.EntityParentField)()
    entityParentField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    entityParentField.Modules.Add(New FeatureSets.AdministratorsOnly())
    entityParentField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({"Display", "Behavior"}))
    With entityParentField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.BuiltInFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With entityParentField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Entity Process Field
    Dim processField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.EntityProcessField)()
    processField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    processField.Modules.Add(New FeatureSets.AdministratorsOnly())
    processField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({"Display", "Behavior"}))
    With processField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      ' The process field set puts EntityProcessFieldFeature ahead of the four features the other
      ' built-in field sets share.
      .RegisterFeature(Of UI.Canvas.Elements.Forms.EntityProcessFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.BuiltInFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With processField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Editors
    Dim booleanField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.BooleanField)()
    booleanField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    booleanField.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The editor field sets use ExtensionFieldFeature in place of BuiltInFieldFeature. The
    ' boolean, multi-select, single-select, entity and user field sets register only those four
    ' shared features.
    booleanField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
       "Behavior",
       "Data Source"
      }))
    With booleanField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With booleanField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Date Field
    Dim dateField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.DateField)()
    dateField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    dateField.Modules.Add(New FeatureSets.AdministratorsOnly())
    dateField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
       "Behavior",
       "Formatting",
       "Data Source"
      }))
    With dateField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      ' The date, decimal, Int32, Int64 and string field sets each put one type-specific feature
      ' ahead of ExtensionFieldFeature, FormFieldFeature, FormElementFeature and ElementGeneral.
      ' Date, decimal and the two integer sets also list "Formatting".
      .RegisterFeature(Of UI.Canvas.Elements.Forms.DateFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With dateField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Decimal
    Dim decimalField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.DecimalField)()
    decimalField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    decimalField.Modules.Add(New FeatureSets.AdministratorsOnly())
    decimalField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
       "Behavior",
       "Formatting",
       "Data Source"
      }))
    With decimalField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.DecimalFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With decimalField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Integer
    Dim Int32Field = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.Int32Field)()
    Int32Field.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    Int32Field.Modules.Add(New FeatureSets.AdministratorsOnly())
    Int32Field.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
       "Behavior",
       "Formatting",
       "Data Source"
      }))
    With Int32Field.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.Int32FieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With Int32Field.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Integer
    Dim Int64Field = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.Int64Field)()
    Int64Field.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    Int64Field.Modules.Add(New FeatureSets.AdministratorsOnly())
    Int64Field.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
       "Behavior",
       "Formatting",
       "Data Source"
      }))
    With Int64Field.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.Int64FieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With Int64Field.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' String
    Dim stringField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.StringField)()
    stringField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    stringField.Modules.Add(New FeatureSets.AdministratorsOnly())
    stringField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Behavior",
       "Data Source"
      }))
    With stringField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.StringFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With stringField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' MultiSelect
    Dim multiSelectField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.MultiSelectField)()
    multiSelectField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    multiSelectField.Modules.Add(New FeatureSets.AdministratorsOnly())
    multiSelectField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Behavior",
       "Data Source"
      }))
    With multiSelectField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With multiSelectField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' SingleSelect
    Dim singleSelectField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.SingleSelectField)()
    singleSelectField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    singleSelectField.Modules.Add(New FeatureSets.AdministratorsOnly())
    singleSelectField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Behavior",
       "Data Source"
      }))
    With singleSelectField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With singleSelectField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Entity
    Dim entityField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.EntityField)()
    entityField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    entityField.Modules.Add(New FeatureSets.AdministratorsOnly())
    entityField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Behavior",
       "Data Source"
      }))
    With entityField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With entityField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' User
    Dim userField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.UserField)()
    userField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    userField.Modules.Add(New FeatureSets.AdministratorsOnly())
    userField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Behavior",
       "Data Source"
      }))
    With userField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.ExtensionFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With userField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Buttons
    Dim formButton = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.FormButton)()
    formButton.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    formButton.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' Nine category names. "Context" and "Security" come between "Behavior" and the five style
    ' entries, which follow the same sequence as in the canvas button set.
    formButton.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Display",
      "Behavior",
      "Context",
      "Security",
      "Default Style",
       "Active Style",
       "Hover Style",
       "Focus Style",
       "Inactive Style"
      }))
    With formButton.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormButtonFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With formButton.RegisterGroup("appearance", "Appearance", New UI.FeatureSets.MicroEditorAssembler())
      ' This is the same generic style feature as the canvas button set's, closed over FormButton
      ' so that it applies to this set's type.
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.ButtonStylesFeature(Of UI.Canvas.Elements.Forms.FormButton)))
    End With
    With formButton.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      ' The form button uses the shared FormElementToolTipFeature, while the canvas button uses
      ' its own ButtonTooltipFeature.
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Text
    Dim textField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.TextField)()
    textField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    textField.Modules.Add(New FeatureSets.AdministratorsOnly())
    textField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Behavior",
       "Security"
      }))
    With textField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      ' The text field skips ExtensionFieldFeature and adds "Security" to its categories, unlike
      ' the editor fields above.
      .RegisterFeature(Of UI.Canvas.Elements.Forms.TextFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With textField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Batch
    Dim batchField = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of UI.Canvas.Elements.Forms.BatchField)()
    batchField.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    batchField.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The batch field lists "List" and "Selection Dialog" after the two common names.
    batchField.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Behavior",
       "List",
       "Selection Dialog"
      }))
    With batchField.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.BatchFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormFieldFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With batchField.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Forms.FormElementToolTipFeature)()
    End With

    ' Canvas Ellipse
    Dim ellipse = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Shapes.Ellipse))
    ellipse.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    ellipse.Modules.Add(New FeatureSets.AdministratorsOnly())
    ellipse.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display"
      }))
    With ellipse.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      ' The ellipse and both triangle sets register ShapeFeature plus ElementGeneral. The
      ' rectangle adds RectangleFeature before ShapeFeature, and the line uses LineFeature instead
      ' of ShapeFeature.
      .RegisterFeature(Of UI.Canvas.Elements.Shapes.ShapeFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Canvas Line 
    Dim line = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Shapes.Line))
    line.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    line.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The line set is the only shape set whose list does not start with "Display"; it lists
    ' "Line", "Start Cap" and "End Cap".
    line.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Line",
       "Start Cap",
       "End Cap"
      }))
    With line.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Shapes.LineFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Canvas Rectangle
    Dim rectangle = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Shapes.Rectangle))
    rectangle.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    rectangle.Modules.Add(New FeatureSets.AdministratorsOnly())
    rectangle.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display"
      }))
    With rectangle.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Shapes.RectangleFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Shapes.ShapeFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Canvas Isosceles Triangle
    Dim isoscelesTriangle = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Shapes.IsoscelesTriangle))
    isoscelesTriangle.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    isoscelesTriangle.Modules.Add(New FeatureSets.AdministratorsOnly())
    isoscelesTriangle.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display"
      }))
    With isoscelesTriangle.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Shapes.ShapeFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Canvas Right Triangle
    Dim rightTriangle = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Shapes.RightTriangle))
    rightTriangle.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    rightTriangle.Modules.Add(New FeatureSets.AdministratorsOnly())
    rightTriangle.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display"
      }))
    With rightTriangle.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Shapes.ShapeFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Process View
    Dim processView = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Process.ProcessView))
    processView.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    processView.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' Nine category names for three process view features, followed by ElementGeneral.
    processView.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Sections",
       "Grid",
       "Key",
       "Current Key",
       "Visited Key",
       "Stage",
       "Current Stage",
       "Selected Stage",
       "Visited Stage"
      }))
    With processView.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Process.ProcessViewFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Process.ProcessViewKeysFeature)()
      .RegisterFeature(Of UI.Canvas.Elements.Process.ProcessViewStagesFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Process State
    Dim processState = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Process.ProcessState))
    processState.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    processState.Modules.Add(New FeatureSets.AdministratorsOnly())
    processState.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Sections",
       "Display"
      }))
    With processState.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Process.ProcessStateFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Process Decisions
    Dim processDecision = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Process.ProcessDecisions))
    processDecision.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    processDecision.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' This canvas process decisions set has no CategoryOrder. It is a different type from
    ' [Shared].Modules.Process.ProcessDecisionUIO, which is registered further down.
    With processDecision.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Process.ProcessDecisionsFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Decision Button
    Dim decisionButton = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Process.DecisionButton))
    decisionButton.Modules.Add(New UI.Canvas.Modules.DynamicsModule())
    decisionButton.Modules.Add(New FeatureSets.AdministratorsOnly())
    decisionButton.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Display",
       "Behavior",
       "Default Style"
      }))
    With decisionButton.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Process.DecisionButtonFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With
    With decisionButton.RegisterGroup("appearance", "Appearance", New UI.FeatureSets.MicroEditorAssembler())
      ' Third closing of the generic button style feature, here over DecisionButton.
      .RegisterFeature(GetType(UI.Canvas.Elements.Common.ButtonStylesFeature(Of UI.Canvas.Elements.Process.DecisionButton)))
    End With
    With decisionButton.RegisterGroup("tooltip", "Tooltip", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Process.DecisionButtonTooltipFeature)()
    End With

    ' Licensing
    Dim license = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Licensing.LicenseUIO))
    license.Modules.Add(New FeatureSets.AdministratorsOnly())
    license.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
      "Modules",
      "User Licenses"
    }))
    ' The license set uses a MicroEditorAssembler for "general" and a MacroEditorAssembler for
    ' "content", each with one feature.
    With license.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Licensing.LicensePropertiesFeature)()
    End With
    With license.RegisterGroup("content", "Content", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Licensing.LicenseContentFeature)()
    End With

    ' Licensing Settings
    Dim licenseSetting = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Licensing.LicensingSettingsUIO))
    licenseSetting.Modules.Add(New FeatureSets.AdministratorsOnly())
    licenseSetting.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General"
    }))
    With licenseSetting.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Licensing.LicensingSettingsFeature)()
    End With

    ' Event History
    Dim eventHistoryView = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.Elements.Views.EventHistoryView))
    ' Unlike the other UI.Canvas element sets with a CategoryOrder, this one adds no
    ' DynamicsModule, so AdministratorsOnly is its first module.
    eventHistoryView.Modules.Add(New FeatureSets.AdministratorsOnly())
    eventHistoryView.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Context",
      "Display"
    }))
    With eventHistoryView.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of UI.Canvas.Elements.Views.EventHistoryViewGeneralFeature)()
      .RegisterFeature(Of UI.Canvas.ElementGeneral)()
    End With

    ' Create Entity
    Dim createEntity = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Actions.CreateEntityAction))
    ' Six action sets follow, each with one MicroEditorAssembler "general" group. Create entity
    ' and execute rule list "Data" and "Behavior", and the other four list only "Data".
    createEntity.Modules.Add(New FeatureSets.AdministratorsOnly())
    createEntity.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Data",
      "Behavior"
    }))
    With createEntity.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Actions.CreateEntityFeature)()
    End With

    ' Download
    Dim download = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Actions.DownloadReportAction))
    download.Modules.Add(New FeatureSets.AdministratorsOnly())
    download.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Data"
    }))
    With download.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Actions.DownloadReportFeature)()
    End With

    ' Execute Rule
    Dim executeRule = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Actions.ExecuteRuleAction))
    executeRule.Modules.Add(New FeatureSets.AdministratorsOnly())
    executeRule.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Data",
      "Behavior"
    }))
    With executeRule.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Actions.ExecuteRuleFeature)()
    End With

    ' Open Email Message
    Dim openMessage = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Actions.OpenEmailMessageAction))
    openMessage.Modules.Add(New FeatureSets.AdministratorsOnly())
    openMessage.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Data"
    }))
    With openMessage.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Actions.OpenEmailMessageFeature)()
    End With

    ' Open Entity
    Dim openEntity = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Actions.OpenEntityAction))
    openEntity.Modules.Add(New FeatureSets.AdministratorsOnly())
    openEntity.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Data"
    }))
    With openEntity.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Actions.OpenEntityFeature)()
    End With

    ' Open Global View 
    Dim openGlobalView = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Actions.OpenGlobalViewAction))
    openGlobalView.Modules.Add(New FeatureSets.AdministratorsOnly())
    openGlobalView.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
       "Data"
      }))
    With openGlobalView.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Actions.OpenGlobalViewFeature)()
    End With

    ' Canvas Variables
    Dim theVariable = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(UI.Canvas.CanvasVariable))
    ' Canvas variables have no CategoryOrder. The feature comes from the local Canvas namespace,
    ' while the set type is UI.Canvas.CanvasVariable.
    theVariable.Modules.Add(New FeatureSets.AdministratorsOnly())
    With theVariable.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Canvas.CanvasVariableFeature)()
    End With

    ' System Variables
    Dim systemVariable = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(SystemVariables.SystemVariableUIO))
    systemVariable.Modules.Add(New FeatureSets.AdministratorsOnly())
    With systemVariable.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of SystemVariables.SystemVariableFeature)()
    End With

    ' Processes
    Dim processDefinition = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Process.ProcessUIO))
    ' The process definition, key, stage and status sets skip CategoryOrder; only the process
    ' decision set among them lists categories.
    processDefinition.Modules.Add(New FeatureSets.AdministratorsOnly())
    With processDefinition.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Process.ProcessGeneralFeature)()
    End With

    ' Process Keys
    Dim processKey = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Process.ProcessKeyUIO))
    processKey.Modules.Add(New FeatureSets.AdministratorsOnly())
    With processKey.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Process.ProcessKeyFeature)()
    End With
    ' The "hiddenFolders" key carries the label "Explorer Folders" and gets its own
    ' MacroEditorAssembler.
    With processKey.RegisterGroup("hiddenFolders", "Explorer Folders", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Process.HiddenFoldersFeature)()
    End With

    ' Process Stages
    Dim processStage = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Process.ProcessStageUIO))
    processStage.Modules.Add(New FeatureSets.AdministratorsOnly())
    With processStage.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Process.ProcessStageFeature)()
    End With

    ' Process Decisions
    Dim processDecisoin = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Process.ProcessDecisionUIO))
    ' A local named processDecision already exists in this method, so this block needs a
    ' differently spelled local to compile.
    processDecisoin.Modules.Add(New FeatureSets.AdministratorsOnly())
    processDecisoin.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
      "Behavior",
      "On Execute"
    }))
    With processDecisoin.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Process.ProcessDecisionFeature)()
    End With

    ' Process Statuses
    Dim processStatus = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Process.ProcessStatusUIO))
    processStatus.Modules.Add(New FeatureSets.AdministratorsOnly())
    With processStatus.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Process.ProcessStatusFeature)()
    End With

    ' Job Entity
    Dim job = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Jobs.JobUIO))
    job.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' Four category names for two features registered in one group, the general feature first and
    ' the schedule feature second.
    job.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
        "General",
        "Schedule",
        "Range",
        "Notifications"
    }))
    With job.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Jobs.JobGeneralFeature)()
      .RegisterFeature(Of Jobs.JobScheduleFeature)()
    End With

    ' Job Events
    Dim jobEvent = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Jobs.JobEventUIO))
    jobEvent.Modules.Add(New FeatureSets.AdministratorsOnly())
    jobEvent.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
       "Result"
    }))
    With jobEvent.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Jobs.JobEventFeature)()
    End With
    ' The job event set gets four groups. "general" uses a MicroEditorAssembler, and "alerts",
    ' "errors" and "details" each use their own MacroEditorAssembler.
    With jobEvent.RegisterGroup("alerts", "Alerts", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Jobs.JobEventAlertsFeature)()
    End With
    With jobEvent.RegisterGroup("errors", "Errors", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Jobs.JobEventErrorsFeature)()
    End With
    With jobEvent.RegisterGroup("details", "Details", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Jobs.JobEventDetailsFeature)()
    End With

    ' Job Notification
    Dim jobNotification = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Jobs.JobNotificationUIO))
    jobNotification.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' The job notification set is the only job set with no CategoryOrder; its one group uses a
    ' MacroEditorAssembler.
    With jobNotification.RegisterGroup("general", "General", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Jobs.JobNotificationFeature)()
    End With

    ' Job Settings
    Dim jobSettings = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Jobs.JobSettingsUIO))
    jobSettings.Modules.Add(New FeatureSets.AdministratorsOnly())
    jobSettings.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General"
    }))
    With jobSettings.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler())
      .RegisterFeature(Of Jobs.JobSettingsFeature)()
    End With
    ' The two notification template groups follow the "general" group. The key "errors" is used
    ' here and in the job event set, each on its own set.
    With jobSettings.RegisterGroup("success", "Success Notification", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Jobs.SuccessTemplateFeature)()
    End With
    With jobSettings.RegisterGroup("errors", "Error Notification", New UI.FeatureSets.MacroEditorAssembler())
      .RegisterFeature(Of Jobs.ErrorTemplateFeature)()
    End With

    ' Themes
    Dim theme = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Themes.ThemeUIO))
    theme.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' "Base 1" to "Base 5" are five separate names listed after "General", six entries in all.
    theme.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
       "Base 1",
       "Base 2",
       "Base 3",
       "Base 4",
       "Base 5"
    }))
    ' All seven theme groups use MicroEditorAssembler written without parentheses, which Visual
    ' Basic accepts for a constructor with no arguments.
    With theme.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.GeneralFeature)()
    End With
    With theme.RegisterGroup("global", "Global", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.GlobalColorsFeature)()
    End With
    With theme.RegisterGroup("hub", "Hub", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.HubColorsFeature)()
    End With
    With theme.RegisterGroup("manage", "Manage", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.ManageColorsFeature)()
    End With
    With theme.RegisterGroup("canvas", "Canvas", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.CanvasColorsFeature)()
    End With
    With theme.RegisterGroup("feature-colors", "Features", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.FeatureColorsFeature)()
    End With
    With theme.RegisterGroup("grid-colors", "Grids", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.GridColorsFeature)()
    End With

    ' Custom Colors
    Dim custom = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Themes.CustomColorUIO))
    custom.Modules.Add(New FeatureSets.AdministratorsOnly())
    ' Custom colors list "General" and "Branding", and the branding set below lists "Base" and
    ' "Accent".
    custom.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "General",
      "Branding"
   }))
    With custom.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.CustomColorFeature)()
    End With

    ' Branding
    Dim branding = UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType([Shared].Modules.Themes.BrandingUIO))
    branding.Modules.Add(New FeatureSets.AdministratorsOnly())
    branding.Modules.Add(New UI.FeatureSets.Modules.CategoryOrder({
      "Base",
      "Accent"
     }))
    ' The last block in the method; the branding feature is registered alone in a
    ' MicroEditorAssembler "general" group.
    With branding.RegisterGroup("general", "General", New UI.FeatureSets.MicroEditorAssembler)
      .RegisterFeature(Of Themes.BrandingFeature)()
    End With

  End Sub

#End Region

End Class
