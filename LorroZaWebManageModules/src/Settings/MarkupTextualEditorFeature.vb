' Edits a markup setting as raw text. Load copies the target's StringValue into Value, and Save
' writes Value back unchanged. The attribute names Value as the primary value for the client
' editor script.
Imports System.Web.Mvc
Imports LorroZa.Services.Framework
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Settings

    <MacroEditor(Script:="PD.Manage.Modules.MarkupTextualEditorFeature", PrimaryValue:="Value")> _
    Public Class MarkupTextualEditorFeature
        Inherits SettingFeatureBase(Of MarkupSettingUIO, SettingEditor)

        Public Sub New(ByVal context As TargetContext)
            MyBase.New(context)

        End Sub

        ''' <summary>
        ''' AllowHtml lets MVC model binding accept markup in Value rather than rejecting it during
        ''' request validation.
        ''' </summary>
        <Order(1)> _
        <AllowHtml()> _
        <StringEditor()> _
        Public Property Value As String

        Public Overrides Sub Load()
            MyBase.Load()

            Me.Value = Me.Target.StringValue

        End Sub

        Public Overrides Sub Save()
            Me.Target.StringValue = Me.Value

        End Sub

    End Class

End Namespace
