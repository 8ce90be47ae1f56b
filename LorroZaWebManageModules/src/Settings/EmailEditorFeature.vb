Imports Ar = LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports System.Web.Mvc

Namespace Settings

    ''' <summary>
    ''' Edits an email setting as a string. AllowHtml lets MVC request validation accept markup in
    ''' Value, so HTML is kept as entered.
    ''' </summary>
    Public Class EmailEditorFeature
        Inherits SettingFeatureBase(Of EmailSettingUIO, SettingEditor)

        ''' <summary>
        ''' Gets or sets the Credential value.
        ''' </summary>
        <Order(1)>
        <AllowHtml>
        <StringEditor>
        Public Property Value As String

        Public Sub New(ByVal context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Load the data for the Setting.
        ''' </summary>
        Public Overrides Sub Load()
            ' The base Load runs first. Value comes from StringValue, not from
            ' EmailSettingUIO.Value.
            MyBase.Load()

            Me.Value = Me.Target.StringValue
        End Sub

        ''' <summary>
        ''' Save the user input data to the target object.
        ''' </summary>
        Public Overrides Sub Save()
            ' Save does not call the base class, so only StringValue is updated.
            Me.Target.StringValue = Me.Value
        End Sub

    End Class
End Namespace
