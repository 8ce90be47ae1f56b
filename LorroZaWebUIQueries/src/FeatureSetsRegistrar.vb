' Registers the feature set that edits a FilterUIO. It attaches a FilterModule to fetch filter
' metadata, and creates one "general" group, built by MacroEditorAssembler, that holds the typed
' value features. FilterSimpleEditor ties a client-side script name to a MacroEditor so that
' feature classes can carry it as an attribute.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Modules

Public Class FilterSimpleEditor
    Inherits MacroEditor
    Public Sub New()
        Me.Script = "PDJS.Shared.Views.FilterSimpleEditor"
    End Sub
End Class

Public Class FeatureSetsRegistrar
    Inherits FeatureSetRegistrar

    Public Overrides Sub Register()
        Dim config As FeatureSetDefinition = Configuration.RegisterFeatureSet(Of FilterUIO)(Nothing)
        ' The module supplies the FilterInfo that value features read in Load and
        ' MeetsLoadConditions.
        config.Modules.Add(New FilterModule())

        Dim generalGroup As FeatureGroupDefinition = config.RegisterGroup("general", "General", New MacroEditorAssembler())
        generalGroup.RegisterFeature(Of FilterDateValueFeature)()
        generalGroup.RegisterFeature(Of FilterDecimalValueFeature)()
        generalGroup.RegisterFeature(Of FilterInt32ValueFeature)()
        generalGroup.RegisterFeature(Of FilterInt64ValueFeature)()
        generalGroup.RegisterFeature(Of FilterListValueFeature)()
        generalGroup.RegisterFeature(Of FilterStringValueFeature)()

    End Sub
End Class
