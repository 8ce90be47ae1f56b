' Creates a new entity through a form-service dialog. The arbiter first fetches form info for an
' entity type and an optional parent, read from its properties. On create, it maps the dialog
' object's document and ACL into a CreateEntityRequest and records service, validation and script
' failures in Errors. The canvas feature loads and saves the document and sets the dialog title.
' On error, it turns the "canvas-response" failure into a silent validation violation. The
' security feature loads only when security is editable and exposes the ACL entries. A micro
' editor only binds a script name.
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

    Public Class CreateDialogArbiter
        Inherits Arbiter(Of FormInfoDTO, CreateDialogUIO)

#Region " Declarations "

        ''' <summary>
        ''' One service client per arbiter instance, shared by OnGenerate and OnCreate.
        ''' </summary>
        Private _formService As IFormService = New FormServiceClient

#End Region

#Region " Methods "

        Protected Overrides Function OnGenerate() As FormInfoDTO

            ' entityTypeId is read as a plain Integer, while parentId is read as a nullable
            ' Integer and may be passed on as Nothing.
            Dim response = _formService.GetFormInfo(New Forms.FormInfoRequest With {.EntityTypeID = Properties.GetValue(Of Integer)("entityTypeId"), .ParentID = Properties.GetValue(Of Integer?)("parentId")})
            ' On a service error, the error is handed to the rule violation manager before Data is
            ' returned.
            If response.HasError Then RuleViolationManager.Throw(response.Error)

            Return response.Data

        End Function

        Protected Overrides Sub OnCreate(dto As FormInfoDTO)

            ' Document and ACL are mapped from the dialog object into service DTOs with
            ' AutoMapper; the parent id is not part of this request.
            Dim response = _formService.CreateEntity(New Forms.CreateEntityRequest With {.ACL = Mapper.Map(Of Services.Security.ACL_DTO)(InnerTarget.Security.ACL), .Document = Mapper.Map(Of DocumentDTO)(InnerTarget.Document), .EntityTypeID = InnerTarget.EntityTypeID})

            'handle errors
            If response.HasError Then
                Errors.AddError(response.Error.Code, response.Error.Message, response.Error.Tags)
                ' A service error skips every check on response.Data below.
                Exit Sub
            End If

            'validation errors
            If response.Data.HasValidationErrors Then
                ' The whole response is kept under the "canvas-response" tag with code -1;
                ' CreateCanvasFeature.OnError looks up exactly this tag.
                Dim tags As New Dictionary(Of String, Object)
                tags.Add("canvas-response", response.Data)
                Errors.AddError(-1, "Canvas Errors", tags)
            Else
                'update control immediately if validation passed 
                InnerTarget.EntityID = response.Data.EntityID
                ' The new entity's id and name are copied back only when validation passed;
                ' otherwise EntityID keeps its earlier value.
                InnerTarget.EntityName = response.Data.EntityName

            End If

            'handle script errors
            If response.Data.HasScriptErrors Then
                ' Script errors are checked whether validation passed or not, and each becomes its
                ' own error with code -1.
                For Each e In response.Data.ScriptErrors
                    Errors.AddError(-1, e)
                Next
            End If

        End Sub

#End Region

    End Class

#End Region


#Region " Features "


    <FeatureSets.MacroEditor(Script:="LorroZa.Web.UI.FeatureSets.Editors.Macro.CanvasEditor", PrimaryValue:="document")>
    Public Class CreateCanvasFeature
        Inherits Feature(Of CreateDialogUIO)

#Region " Declarations "

        Private _Document As Canvas.Document

#End Region

#Region " Constructors "

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Properties "

        Public Property Document() As Canvas.Document
            Get
                Return _Document
            End Get
            Set(value As Canvas.Document)
                _Document = value
            End Set
        End Property

#End Region

#Region " Methods "

        Public Overrides Sub Load()
            Document = Target.Document
            ' The dialog title is posted as a message, so an EntityTypeName of "Invoice" yields
            ' "Create Invoice".
            Context.Messages.Add(New Message(New DictionaryEntry("dialogTitle", "Create " & Target.EntityTypeName)))
        End Sub

        Public Overrides Sub Save()
            Target.Document = Document
        End Sub

        Public Overrides Sub OnError(errors As IErrorCodeCollection)

            ' The base handling runs first; only the canvas-response error is then taken over
            ' here.
            MyBase.OnError(errors)

            Dim errorCode = errors.GetErrorByTag("canvas-response")
            If errorCode Is Nothing Then Return

            ' The error is marked handled and re-raised as a validation violation tagged "silent",
            ' carrying the same response object.
            errorCode.Handled = True
            Dim rv As New ValidationViolation(Me, "", "ValidationErrors")
            rv.Tags.Add("silent", True)
            rv.Tags.Add("canvas-response", errorCode.Tags("canvas-response"))
            RuleViolationManager.ValidationViolations.Add(rv)

        End Sub

#End Region

    End Class

    Public Class CreateDialogUIO

#Region " Properties "

        Public Property Document As Canvas.Document

        Public Property EntityID As Integer?

        Public Property EntityName As String

        Public Property EntityTypeID As Integer

        Public Property EntityTypeName As String

        Public Property ParentID As Integer?

        ''' <summary>
        ''' Properties starts as a new instance, unlike in PropertiesDialogUIO, so it is not Nothing
        ''' after construction.
        ''' </summary>
        Public Property Properties As EntityPropertiesUIO = New EntityPropertiesUIO

        Public Property Security As SecurityUIO

#End Region

    End Class


    <FeatureSets.MacroEditor(Script:="LorroZa.Web.UI.FeatureSets.Editors.Macro.AclEditor", PrimaryValue:="aces")>
    Public Class CreateSecurityFeature
        Inherits Feature(Of CreateDialogUIO)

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
            ' EntityID is only set after a successful create, so the securable id comes from the
            ' ACL instead.
            SecurableId = Target.Security.ACL.SecurableID
            Enabled = Target.Security.IsEditable
            ' DirectCast throws an InvalidCastException if the current user is not an Identity.
            UserDisplayName = DirectCast(ClientEnvironment.User, Identity).DisplayName
            Permissions = Target.Security.Permissions
            ' Advanced ACL editing is always off while creating.
            IsAdvancedAllowed = False
        End Sub

        Public Overrides Sub Save()
            Target.Security.ACL.Aces = Aces
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' This feature loads only when security is editable; being viewable is not enough
            ' here.
            Return Target.Security.IsEditable
        End Function

#End Region

    End Class

#End Region


#Region " Controls "

    Public Class EntitySelectionEditor
        Inherits FeatureSets.MicroEditor

#Region " Constructors "

        Public Sub New()
            ' The editor is identified solely by this script name, set at construction.
            MyBase.Script = "LorroZa.Web.UI.FeatureSets.Editors.EntitySelectionEditor"
        End Sub

#End Region

    End Class

#End Region


End Namespace
