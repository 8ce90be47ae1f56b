' Edits an existing entity through the same form service used for creation. The arbiter reads the
' entity id from its properties and stores it in ID. It uses that ID both to fetch form info and
' to build the EditEntityRequest on commit. Failures are reported in the same pattern as creation:
' a service error stops processing, validation failures go under the "canvas-response" tag, and
' script errors are added one by one. SecurityFeature copies ACL entries and permission flags from
' the dialog's SecurityUIO and writes only the entries back.
Imports AutoMapper
Imports LorroZa.Client.Shared
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Rules
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.UI
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets

Namespace Entities

#Region " Arbiters "

    Public Class PropertiesDialogArbiter
        Inherits Arbiter(Of FormInfoDTO, PropertiesDialogUIO)

#Region " Declarations "

        Private _formService As IFormService = New FormServiceClient

#End Region

#Region " Methods "

        Protected Overrides Function OnGenerate() As FormInfoDTO

            ' ID is set here and reused by OnCommit, so OnGenerate has to run before OnCommit.
            ID = Properties.GetValue(Of Integer?)("entityId")

            Dim response = _formService.GetFormInfo(New Forms.FormInfoRequest With {.EntityID = ID})
            If response.HasError Then RuleViolationManager.Throw(response.Error)

            Return response.Data

        End Function

        Protected Overrides Sub OnCommit(dto As FormInfoDTO)

            ' The edit is keyed by the stored ID, not by InnerTarget.EntityID.
            Dim response = _formService.EditEntity(New Forms.EditEntityRequest With {.ACL = Mapper.Map(Of Services.Security.ACL_DTO)(InnerTarget.Security.ACL), .Document = Mapper.Map(Of DocumentDTO)(InnerTarget.Document), .EntityID = ID})

            If response.HasError Then
                Errors.AddError(response.Error.Code, response.Error.Message, response.Error.Tags)
                ' A service error skips the validation and script checks below.
                Exit Sub
            End If

            'validation errors
            If response.Data.HasValidationErrors Then
                ' Same tag and code -1 as the create dialog, so a handler looking for
                ' "canvas-response" treats both paths alike.
                Dim tags As New Dictionary(Of String, Object)
                tags.Add("canvas-response", response.Data)
                Errors.AddError(-1, "Canvas Errors", tags)
            Else
                ' Id and name are refreshed only when validation passed.
                InnerTarget.EntityID = response.Data.EntityID
                InnerTarget.EntityName = response.Data.EntityName
            End If

            'handle script errors
            If response.Data.HasScriptErrors Then
                For Each e In response.Data.ScriptErrors
                    Errors.AddError(-1, e)
                Next
            End If

        End Sub

#End Region

    End Class

#End Region

#Region " Entities "

    Public Class PropertiesDialogUIO

#Region " Properties "

        Public Property Document As Canvas.Document

        Public Property EntityID As Integer?

        Public Property EntityName As String

        Public Property EntityTypeID As Integer

        Public Property EntityTypeName As String

        Public Property Properties As EntityPropertiesUIO

        Public Property Security As SecurityUIO

        Public Property Tags As List(Of String)

#End Region


    End Class

#End Region

#Region " Features "


    <FeatureSets.MacroEditor(Script:="LorroZa.Web.UI.FeatureSets.Editors.Macro.AclEditor", PrimaryValue:="aces")>
    Public Class SecurityFeature
        Inherits Feature(Of PropertiesDialogUIO)

#Region " Constructors "

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Properties "

        Public Property Permissions As Security.PermissionCollectionUIO

        Public Property SecurableId As Integer?

        Public Property Aces As Security.AceCollectionUIO

        Public Property Enabled As Boolean

        Public Property IsAdvancedAllowed As Boolean

        Public Property UserDisplayName As String


#End Region

#Region " Methods "

        Public Overrides Sub Load()
            Aces = Target.Security.ACL.Aces
            ' Here the securable id is the entity's own id, whereas the create feature takes it
            ' from the ACL.
            SecurableId = Target.EntityID
            Enabled = Target.Security.IsEditable
            UserDisplayName = DirectCast(ClientEnvironment.User, Identity).DisplayName
            Permissions = Target.Security.Permissions
            ' Advanced editing follows IsCascadeAllowed; with a cascade-allowed flag of False, the
            ' editor gets False.
            IsAdvancedAllowed = Target.Security.IsCascadeAllowed
        End Sub

        Public Overrides Sub Save()
            ' Only the ACE list is written back; permissions and flags are load-only.
            Target.Security.ACL.Aces = Aces
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' Loads for view-only access too; in that case Load sets Enabled to False.
            Return Target.Security.IsViewable OrElse Target.Security.IsEditable
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Its flags decide whether a security feature loads at all and whether its ACL is editable.
    ''' </summary>
    Public NotInheritable Class SecurityUIO

#Region " Properties "

        Public Property IsViewable As Boolean

        Public Property IsEditable As Boolean

        Public Property IsCascadeAllowed As Boolean

        Public Property ACL As Security.AclUIO

        Public Property Permissions As Security.PermissionCollectionUIO

#End Region

    End Class

#End Region


End Namespace
