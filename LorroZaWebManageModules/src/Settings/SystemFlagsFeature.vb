Imports Ar = LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Settings

    ''' <summary>
    ''' Represents the SystemFlags in the UI.
    ''' </summary>
    <ResourceAssignment(GetType(Ar.Features), "SystemFlags")>
    Public Class SystemFlagsFeature
        Inherits Feature(Of SystemFlagsUIO)

        ''' <summary>
        ''' Gets or sets the CustomForm flag.
        ''' </summary>
        <Order(1)>
        <BooleanEditor>
        Public Property CustomForm As Boolean

        ''' <summary>
        ''' Gets or sets the HtmlTemplateForm flag.
        ''' </summary>
        <Order(2)>
        <BooleanEditor>
        Public Property HtmlTemplateForm As Boolean

        ''' <summary>
        ''' gets or sets the ProcessKeyHiddenFolders flag.
        ''' </summary>
        <Order(3)>
        <BooleanEditor>
        Public Property ProcessKeyHiddenFolders As Boolean

        ''' <summary>
        ''' Each flag added to SystemFlagsUIO needs a property here plus a line in Load and in Save.
        ''' Otherwise the flag is neither shown nor edited.
        ''' </summary>
        Public Sub New(ByVal context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Load the data for the SystemFlags.
        ''' </summary>
        Public Overrides Sub Load()
            ' Target must be set before Load runs. If Target is Nothing, these reads throw.
            Me.CustomForm = Me.Target.CustomForm
            Me.HtmlTemplateForm = Me.Target.HtmlTemplateForm
            Me.ProcessKeyHiddenFolders = Me.Target.ProcessKeyHiddenFolders
        End Sub

        ''' <summary>
        ''' Save the user input data to the target object.
        ''' </summary>
        Public Overrides Sub Save()
            ' Save only writes to Target. No service is called here, and the flags are persisted
            ' only when the arbiter commits.
            Me.Target.CustomForm = Me.CustomForm
            Me.Target.HtmlTemplateForm = Me.HtmlTemplateForm
            Me.Target.ProcessKeyHiddenFolders = Me.ProcessKeyHiddenFolders
        End Sub
    End Class
End Namespace
