' Registers a client-script-driven editor for a markup setting. It adds no properties and inherits
' its Load and Save behaviour from the base feature.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings

    <MacroEditor(Script:="PD.Manage.Modules.MarkupVisualEditorFeature")> _
    Public Class MarkupVisualEditorFeature
        Inherits SettingFeatureBase(Of MarkupSettingUIO, SettingEditor)

        Public Sub New(ByVal context As TargetContext)
            MyBase.New(context)

        End Sub

    End Class

End Namespace
