' Carries the editable fields of an entity type, with validation attributes that limit lengths and
' require the custom ID, icon and name. The model is filled from an existing EntityType, and its
' shared and instance methods list, create and delete types through EntityType. Create checks the
' custom ID for uniqueness before it builds and persists a new type, then writes the new Id back
' into the model.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra
Imports LorroZa.Web
Imports LorroZa.Core

Namespace EntityTypes
    Public Class EntityTypeModel

        Public Sub New()

        End Sub

        Sub New(type As EntityType)
            If type Is Nothing Then
                RuleViolationManager.Throw("The selected entity type does not exist.")
            End If
            Me.CustomID = type.CustomId
            Me.Description = type.Description
            Me.Icon = type.Icon
            Me.ID = type.Id
            Me.IsExplorable = type.IsExplorable
            Me.IsRoot = type.IsRoot
            Me.IsShortcut = type.IsShortcut
            Me.Name = type.Name
        End Sub

        <Required()>
        <CustomIdPattern()>
        <StringLength(50)>
        Public Property CustomID As String

        <StringLength(1000)>
        Public Property Description As String

        <Required()>
        <StringLength(50)>
        Public Property Icon As String

        Public Property ID As Integer?

        <Required()>
        <StringLength(50)>
        Public Property Name As String

        Public Property IsExplorable As Boolean

        Public Property IsRoot As Boolean

        Public Property IsShortcut As Boolean

        ''' <summary>
        ''' Built-in types and types that still have instances cannot be deleted. The count is
        ''' fetched first so it can go into the message: 3 instances gives "there are 3
        ''' instance(s)".
        ''' </summary>
        Public Shared Sub Delete(typeId As Integer)
            Dim type = EntityType.Load(typeId)
            Dim instanceCount As Long = type.GetEntityCount()
            If type.IsBuiltIn Then
                RuleViolationManager.Throw("The entity type cannot be deleted because it is built-in and required by the system.", instanceCount)
            End If
            If instanceCount > 0 Then
                RuleViolationManager.Throw("The entity type cannot be deleted because there are {0} instance(s).", instanceCount)
            End If
            type.Delete()
        End Sub

        Public Sub Create()
            Dim type As EntityType = Nothing
            If Sydatra.Data.Entities.ElementWithCustomId(Of EntityType, Integer).Exists(CustomID) Then
                ' The error is tied to the CustomID property so it shows against that field.
                RuleViolationManager.Throw(Of EntityTypeModel, String)(Me, Function(model) model.CustomID, "The Custom ID is in use by another entity type.")
            End If
            type = EntityType.Create(CustomID, Icon, Name, Description)
            ' IsRoot and IsShortcut are set after Create and before Persist, so they are stored
            ' with the new type.
            type.IsRoot = IsRoot
            type.IsShortcut = IsShortcut
            type.Persist()
            Me.ID = type.Id
        End Sub

        Public Shared Function GetEntityTypes() As List(Of EntityTypeModel)
            Dim types As New List(Of EntityTypeModel)
            For Each explorableType As EntityType In EntityType.ListExplorable()
                types.Add(New EntityTypeModel(explorableType))
            Next explorableType
            Return types
        End Function

    End Class
End Namespace
