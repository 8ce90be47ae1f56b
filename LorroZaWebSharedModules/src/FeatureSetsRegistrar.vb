''' <summary>
''' Registers four feature sets with the current feature-set configuration, each keyed by a UI
''' object type, and fills each one with named groups. Each group pairs a key and a display label
''' with an editor assembler, and holds exactly one feature type. Two of the sets also get a
''' CategoryOrder module. The other two are registered with GetType instead of a type argument.
''' </summary>
Public Class FeatureSetsRegistrar
    Inherits Web.UI.FeatureSets.FeatureSetRegistrar

    ''' <summary>
    ''' Each With block works on the object that RegisterFeatureSet returns, so the modules and
    ''' groups below it are added to that set and not to the configuration.
    ''' </summary>
    Public Overrides Sub Register()
        With Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Views.ViewAnchorsUIO)()
            ' CategoryOrder receives its category names in the order given; here the only one is
            ' General.
            .Modules.Add(New Web.UI.FeatureSets.Modules.CategoryOrder("General"))
            .RegisterGroup("entityTypes", "Entity Types", New Web.UI.FeatureSets.MacroEditorAssembler()).RegisterFeature(GetType(Views.ViewEntTypeAnchorFeature))
            .RegisterGroup("documentTypes", "Document Types", New Web.UI.FeatureSets.MacroEditorAssembler()).RegisterFeature(GetType(Views.ViewDocTypeAnchorFeature))
        End With

        With Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(Of Personalization.PreferencesUIO)()
            ' Three categories are listed, in the order Explorer, Content Lists, then Views.
            .Modules.Add(New Web.UI.FeatureSets.Modules.CategoryOrder("Explorer", "Content Lists", "Views"))
            .RegisterGroup("user", "User", New Web.UI.FeatureSets.MicroEditorAssembler).RegisterFeature(GetType(Personalization.UserPreferencesFeature))
            .RegisterGroup("administrator", "Administrator", New Web.UI.FeatureSets.MicroEditorAssembler).RegisterFeature(GetType(Personalization.AdministratorPreferencesFeature))
        End With

        ' This set and the file-properties set below add no CategoryOrder module.
        With Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Entities.EntityDialogUIO))
            ' RegisterGroup returns the group so a feature can be chained onto it; the key
            ' (general) is separate from the label (General).
            .RegisterGroup("general", "General", New Web.UI.FeatureSets.MacroEditorAssembler()).RegisterFeature(Of Entities.CanvasFeature)()
            .RegisterGroup("security", "Security", New Web.UI.FeatureSets.MacroEditorAssembler()).RegisterFeature(Of Entities.AccessControlFeature)()
            ' Settings uses MicroEditorAssembler while the other groups in this set use
            ' MacroEditorAssembler.
            .RegisterGroup("settings", "Settings", New Web.UI.FeatureSets.MicroEditorAssembler()).RegisterFeature(Of Entities.SettingsFeature)()
            .RegisterGroup("tags", "Tags", New Web.UI.FeatureSets.MacroEditorAssembler()).RegisterFeature(Of Entities.TagsFeature)()
        End With

        ' The keys general and settings repeat those of the entity set, but each group belongs to
        ' its own set.
        With Web.UI.FeatureSets.Configuration.Current.RegisterFeatureSet(GetType(Files.FilePropertiesDialogUIO))
            .RegisterGroup("general", "General", New Web.UI.FeatureSets.MacroEditorAssembler()).RegisterFeature(Of Files.FilePropertiesCanvasFeature)()
            .RegisterGroup("settings", "Settings", New Web.UI.FeatureSets.MicroEditorAssembler).RegisterFeature(Of Files.FilePropertiesSettingsFeature)()
        End With
    End Sub

End Class
