Imports System.ComponentModel.DataAnnotations
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Jobs
    ''' <summary>
    ''' Exposes the job settings.
    ''' </summary>
    <ResourceAssignment(GetType(Features), "JobSettings")> _
    Public Class JobSettingsFeature
        Inherits Feature(Of JobSettingsUIO)

        ''' <summary>
        ''' Creates a new instance of the class.
        ''' </summary>
        ''' <param name="target">The Feature Set context object.</param>
        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' The picker selects a role, not a user, because of SelectionType Role.
        ''' </summary>
        <Order(1),
         MapErrorCodes(1),
         IdentitySelectionEditor(SelectionType:=Editors.IdentitySelectionType.Role)>
        Public Property RunAs() As String

        ''' <summary>
        ''' Loads Feature Set data.
        ''' </summary>
        Public Overrides Sub Load()
            ' Load and Save copy RunAs unchanged in both directions.
            RunAs = Target.RunAs
        End Sub

        ''' <summary>
        ''' Saves the Feature Set data back to the target.
        ''' </summary>
        Public Overrides Sub Save()
            ' Target.RunAs receives whatever the picker returned. No check is made here.
            Target.RunAs = RunAs
        End Sub
    End Class
End Namespace
