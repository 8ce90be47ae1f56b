Imports System.Web.Mvc
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Jobs
    ''' <summary>
    ''' Renders a Feature Set that enables errors template editing.
    ''' </summary>
    <RichTextEditor()>
    Public Class ErrorTemplateFeature
        Inherits Feature(Of JobSettingsUIO)

        ''' <summary>
        ''' Creates a new instance of the class.
        ''' </summary>
        ''' <param name="target">The Feature Set context object.</param>
        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' Holds the value of the Content property.
        ''' </summary>
        <AllowHtml()>
        Public Property Content As String

        ''' <summary>
        ''' Initializes the feature set.
        ''' </summary>
        Public Overrides Sub Load()
            ' Load and Save must use the same target property, ErrorMessage. Otherwise edits land
            ' somewhere other than where they were read.
            Me.Content = Target.ErrorMessage
        End Sub

        ''' <summary>
        ''' Saves feature set information back to the target.
        ''' </summary>
        Public Overrides Sub Save()
            ' AllowHtml on Content lets MVC model binding accept markup, so the stored template
            ' may contain HTML.
            Target.ErrorMessage = Me.Content
        End Sub
    End Class
End Namespace
