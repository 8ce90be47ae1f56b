' Read-only settings feature for an existing entity. Load copies its id, type name, creator and
' creation date, ancestors, and process fields out of the target's property dictionary. Display
' order comes from the Order attributes, and HasProcess checks whether a "Process" key exists.
Imports LorroZa.Web.Shared.Controls.Editors.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Entities
    <ResourceResolvers.ResourceAssignment(GetType(Web.Resources.Features), "EntitySettings")>
    Public Class SettingsFeature
        Inherits Web.UI.FeatureSets.Feature(Of EntityDialogUIO)

        <Order(1), Lock, StringEditor>
        Public Property Id As Integer

        <Order(2), Lock, StringEditor>
        Public Property TypeName As String

        <Order(3), Lock, StringEditor>
        Public Property CreatedBy As String

        <Order(4), Lock, StringEditor>
        Public Property CreatedDate As String

        <Order(5), Lock, AncestorsEditor>
        Public Property Ancestors As List(Of LorroZa.Services.Canvas.Forms.AncestorDTO)


        <Order(1), Lock, StringEditor, Ignore("HasProcess", False)>
        Public Property Process As String

        <Order(2), Lock, StringEditor, Ignore("HasProcess", False)>
        Public Property ProcessKey As String


        <Order(3), Lock, StringEditor, Ignore("HasProcess", False)>
        Public Property ProcessStage As String

        <Order(4), Lock, StringEditor, Ignore("HasProcess", False)>
        Public Property ProcessStatus As String

        ''' <summary>
        ''' The icon properties carry no editor attributes, unlike the fields above.
        ''' </summary>
        Public Property ProcessKeyIcon As String
        Public Property ProcessStageIcon As String
        Public Property ProcessStatusIcon As String

        Public Sub New(parent As Web.UI.FeatureSets.TargetContext)
            MyBase.New(parent)
        End Sub

        Public Overrides Sub Load()
            ' .Value throws InvalidOperationException when EntityId is Nothing.
            ' MeetsLoadConditions admits only the non-create case.
            Me.Id = Me.Target.EntityId.Value
            Me.TypeName = Me.Target.EntityTypeName

            Me.CreatedBy = Me.Target.Properties.GetValue(Of String)("CreatedBy")
            ' A missing "CreatedDate" yields the default DateTime's text, not an empty string. A
            ' value stored as text instead of DateTime throws InvalidCastException.
            Me.CreatedDate = Me.Target.Properties.GetValue(Of DateTime)("CreatedDate").ToString

            Me.Ancestors = GetAncestors()

            Me.Process = Me.Target.Properties.GetValue(Of String)("Process")
            Me.ProcessKey = Me.Target.Properties.GetValue(Of String)("ProcessKey")
            Me.ProcessStage = Me.Target.Properties.GetValue(Of String)("ProcessStage")
            Me.ProcessStatus = Me.Target.Properties.GetValue(Of String)("ProcessStatus")

            Me.ProcessKeyIcon = Me.Target.Properties.GetValue(Of String)("ProcessKeyIcon")
            Me.ProcessStageIcon = Me.Target.Properties.GetValue(Of String)("ProcessStageIcon")
            Me.ProcessStatusIcon = Me.Target.Properties.GetValue(Of String)("ProcessStatusIcon")
        End Sub

        ''' <summary>
        ''' Reads the dictionary again on each call, and returns False for both a missing list and
        ''' an empty one.
        ''' </summary>
        Public Function HasAncestors() As Boolean
            Dim ancestors As List(Of LorroZa.Services.Canvas.Forms.AncestorDTO) = Me.GetAncestors
            Return ancestors IsNot Nothing AndAlso ancestors.Count > 0
        End Function

        Public Function HasProcess() As Boolean
            ' Tests only that the key exists, so a "Process" entry holding Nothing still counts.
            Return Me.Target.Properties.ContainsKey("Process")
        End Function

        ''' <summary>
        ''' Settings are shown only for existing entities.
        ''' </summary>
        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Not MyBase.IsCreateRequired
        End Function

        Public Function GetAncestors() As List(Of LorroZa.Services.Canvas.Forms.AncestorDTO)
            Return Me.Target.Properties.GetValue(Of List(Of LorroZa.Services.Canvas.Forms.AncestorDTO))("Ancestors")
        End Function

    End Class
End Namespace
