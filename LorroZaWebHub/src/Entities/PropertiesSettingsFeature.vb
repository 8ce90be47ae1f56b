Imports LorroZa.Web.UI.Canvas.Forms
Imports System.Collections.Generic
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Services.Canvas.Forms
Imports System.Linq

Namespace Entities
''' <summary> 
''' Represents the settings feature that is linked to the canvas editor on the ArtifactSheet property tab.
''' </summary>
Public Class PropertiesSettingsFeature
    Inherits Feature(Of PropertiesDialogUIO)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)

    End Sub

#Region " Properties "


    ''' <summary>Gets or sets the Id value.</summary>
    <StringEditor(Order:=1, Category:="General", Label:="ID")>
    <Lock>
    Public Property Id As Integer

    ''' <summary>Gets or sets the TypeName value.</summary>
    <StringEditor(Order:=2, Category:="General")>
    <Lock>
    Public Property TypeName As String

    ''' <summary>Gets or sets the CreatedBy value.</summary>
    <StringEditor(Order:=3, Category:="General")>
    <Lock>
    Public Property CreatedBy As String

    ''' <summary>Gets or sets the CreatedDate value.</summary>
    <StringEditor(Order:=4, Category:="General")>
    <Lock>
    Public Property CreatedDate As String

    ''' <summary>Gets or sets the Ancestors value.</summary>
    <AncestorsEditor(Category:="General", Order:=5)>
    <Lock>
    <Ignore("HasAncestors", False)>
    Public Property Ancestors As List(Of AncestorDTO)
    ''' <summary>Gets or sets the Process value.</summary>
    <StringEditor(Order:=1, Category:="Process")>
    <Lock>
    <Ignore("HasProcess", False)>
    Public Property Process As String
    ''' <summary>Gets or sets the ProcessKey value.</summary>
    <StringEditor(Order:=2, Category:="Process")>
    <Lock>
    <Ignore("HasProcess", False)>
    Public Property ProcessKey As String

    ''' <summary>Gets or sets the ProcessStage value.</summary>
    <StringEditor(Order:=3, Category:="Process")>
    <Lock>
    <Ignore("HasProcess", False)>
    Public Property ProcessStage As String

    ''' <summary>Gets or sets the ProcessStatus value.</summary>
    <StringEditor(Order:=4, Category:="Process")>
    <Lock>
    <Ignore("HasProcess", False)>
    Public Property ProcessStatus As String

    ''' <summary>Gets or sets the icon value of the ProcessKey.</summary>
    Public Property ProcessKeyIcon As String

    ''' <summary>Gets or sets the icon value of the ProcessStage.</summary>
    Public Property ProcessStageIcon As String

    ''' <summary>Gets or sets the icon value of the ProcessStatus.</summary>
    Public Property ProcessStatusIcon As String
#End Region

#Region " Methods "
    ''' <summary>Initializes the feature.</summary>
    Public Overrides Sub Load()

        ' Requires an entity with an ID: .Value throws InvalidOperationException when EntityID has
        ' no value.
        Me.Id = Target.EntityID.Value
        Me.TypeName = Target.EntityTypeName
        Me.CreatedBy = Target.Properties.GetValue(Of String)("CreatedBy")
        ' Uses the current culture's default date and time pattern, so the shown text varies by
        ' locale.
        Me.CreatedDate = Target.Properties.GetValue(Of Date)("CreatedDate").ToString()
        ' Loaded even when empty; the Ignore attribute hides the editor when HasAncestors returns
        ' False.
        Me.Ancestors = GetAncestors()
        ' The Process, ProcessKey, ProcessStage and ProcessStatus fields are all hidden through
        ' the same HasProcess check, not field by field.
        Me.Process = Target.Properties.GetValue(Of String)("Process")
        Me.ProcessKey = Target.Properties.GetValue(Of String)("ProcessKey")
        Me.ProcessStage = Target.Properties.GetValue(Of String)("ProcessStage")
        Me.ProcessStatus = Target.Properties.GetValue(Of String)("ProcessStatus")
        ' Unlike the fields they accompany, the icons carry no editor attribute.
        Me.ProcessKeyIcon = Target.Properties.GetValue(Of String)("ProcessKeyIcon")
        Me.ProcessStageIcon = Target.Properties.GetValue(Of String)("ProcessStageIcon")
        Me.ProcessStatusIcon = Target.Properties.GetValue(Of String)("ProcessStatusIcon")
    End Sub

    Public Function GetAncestors() As List(Of AncestorDTO)
        ' Reads the property bag on every call; HasAncestors does its own lookup rather than
        ' reusing Ancestors.
        Return Target.Properties.GetValue(Of List(Of AncestorDTO))("Ancestors")
    End Function
    
    ''' <summary>
    ''' Named in the Ignore attribute on Ancestors; renaming it means updating that string.
    ''' </summary>
    Public Function HasAncestors() As Boolean
        Dim obj As List(Of AncestorDTO) = GetAncestors()
        ' Both Nothing and an empty list count as no ancestors.
        Return obj IsNot Nothing AndAlso obj.Count > 0
    End Function

    Public Function HasProcess() As Boolean
        ' Tests only that the Process key exists, so a key holding Nothing still counts as having
        ' a process; the other process keys are not checked.
        Return Target.Properties.ContainsKey("Process")
    End Function
#End Region


End Class
End Namespace
