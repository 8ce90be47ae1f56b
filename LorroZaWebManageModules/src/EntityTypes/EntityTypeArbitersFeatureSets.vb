' Supplies the server-side pieces for editing entity types: an arbiter that loads, saves and
' creates entity types through the entity type service, and features that expose general settings,
' entity-level security and access control lists as editable properties. Each feature copies
' values from Target in Load and writes them back in Save, while the arbiter moves the whole
' object to and from the service. Service failures are handled in two ways: loading passes errors
' to RuleViolationManager.Throw, while commit and create add them to Errors. Several attributes
' name methods such as IsEntitySecurityEnabled and IsCreateOrDialog by string.
Imports LorroZa.Client.Shared
Imports LorroZa.Services
Imports LorroZa.Services.Entities
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Services.Events
Imports LorroZa.Services.Membership
Imports LorroZa.Services.RuleViolations
Imports LorroZa.Services.Search
Imports LorroZa.Services.Search.Criteria
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.Manage.Modules.EntityTypes
Imports LorroZa.Web.Manage.Modules.EntityTypes.Relationships
Imports LorroZa.Web.Shared.Modules.EntityTypes
Imports LorroZa.Web.Shared.Modules.Security
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace EntityTypes

  Public Class EntityTypeArbiter
    Inherits Arbiter(Of EntityTypeDTO, EntityTypeUIO)

#Region "Fields"

    Private _entityTypeService As IEntityTypeService = New EntityTypeServiceClient

#End Region

#Region "Methods"

    ''' <summary>
    ''' Fetches the entity type by ID; dto stays Nothing unless the service response has no error.
    ''' </summary>
    Protected Overrides Function OnLoad() As EntityTypeDTO
      Dim dto As EntityTypeDTO = Nothing

      Dim loadEntityTypeResponse = _entityTypeService.LoadEntityType(ID.Value)
      If loadEntityTypeResponse.HasError Then
        RuleViolationManager.Throw(loadEntityTypeResponse.Error)
      Else
        dto = loadEntityTypeResponse.Data
      End If

      Return dto
    End Function

    ''' <summary>
    ''' Save errors are added to Errors instead of being passed to RuleViolationManager, unlike
    ''' OnLoad.
    ''' </summary>
    Protected Overrides Sub OnCommit(ByVal dto As EntityTypeDTO)
      Dim saveEntityTypeResponse = _entityTypeService.SaveEntityType(dto)
      If saveEntityTypeResponse.HasError Then
        Errors.AddError(saveEntityTypeResponse.Error)
      End If
    End Sub

    Protected Overrides Sub OnCreate(dto As EntityTypeDTO)
      Dim addEntityTypeResponse = _entityTypeService.AddEntityType(dto)
      If addEntityTypeResponse.HasError Then
        Errors.AddError(addEntityTypeResponse.Error)
      Else
        ' Writes the ID that the service returns back onto the inner target, so later operations
        ' on this target refer to the newly created entity type.
        InnerTarget.ID = addEntityTypeResponse.Data.Value
      End If
    End Sub

#End Region

  End Class

  Public Class UserPermissionsEditor
    Inherits MacroEditor
    Public Sub New()
      ' Script is set to this type's full name.
      Script = GetType(UserPermissionsEditor).FullName
    End Sub
  End Class

  <MacroEditor(Script:="PDJS.Shared.Security.AccessControlEditor", PrimaryValue:="aces")>
  Public Class EntityTypeAccessControlFeature
    Inherits Feature(Of EntityTypeUIO)

#Region "Fields"

    Private m_entityTypeService As IEntityTypeService = New EntityTypeServiceClient

#End Region

#Region "Constructors"

    Public Sub New(target As TargetContext)
      MyBase.New(target)
    End Sub

#End Region

#Region "Properties"

    Public Property Aces As New AceCollectionUIO

    Public Property Enabled As Boolean = True

    Public Property IsAdvancedAllowed As Boolean = False

    Public Property Permissions As New PermissionCollectionUIO

    Public Property SecurableId As Integer?

    Public Property UserDisplayName As String

#End Region

#Region "Methods"

    ''' <summary>
    ''' Loads this instance
    ''' </summary>
    Public Overrides Sub Load()
      SecurableId = Target.ID
      ' DirectCast throws InvalidCastException if the current user object is not an Identity.
      UserDisplayName = DirectCast(ClientEnvironment.User, Identity).Name
      Permissions = Target.Permissions
      Aces = Target.ACL.Aces
    End Sub

    ''' <summary>
    ''' Saves this instance
    ''' </summary>
    Public Overrides Sub Save()
      ' Only Aces is written back; SecurableId, UserDisplayName and Permissions are filled for
      ' display on load and never saved.
      Target.ACL.Aces = Aces
    End Sub

    ''' <summary>
    ''' Determines whether [meets load conditions].
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overrides Function MeetsLoadConditions() As Boolean
      ' Access control is loaded only for an existing entity type, not while the arbiter still
      ' requires a create.
      Return Not Arbiter.IsCreateRequired
    End Function

#End Region

  End Class


  <ResourceAssignment(GetType(Web.Resources.Features), "EntityTypeSecurity")>
  Public Class EntityTypeSecurityFeature
    Inherits Feature(Of EntityTypeUIO)

#Region "Fields"

    Private _entityService As IEntityService = New EntityServiceClient

#End Region

#Region "Constructors"

    Public Sub New(target As TargetContext)
      MyBase.New(target)
    End Sub

#End Region

#Region "Properties"

    <Editors.Modifiers.Order(1)>
    <Editors.Modifiers.OnChangePostback(False)>
    <BooleanEditor()>
    Public Property EnableEntitySecurity As Boolean = False

    <Editors.Modifiers.Order(2)>
    <Editors.Modifiers.Ignore("IsEntitySecurityEnabled", False)>
    <BooleanEditor()>
    Public Property CopyParentAclOnCreate As Boolean = False

    <Editors.Modifiers.Order(3)>
    <Editors.Modifiers.Ignore("IsEntitySecurityEnabled", False)>
    <AceEditor()>
    Public Property CreatorAce As AceUIO = New AceUIO

    ''' <summary>
    ''' Filled from the entity service on every Load and never written back to Target.
    ''' </summary>
    Public Property CreatorPermissions As New PermissionCollectionUIO

#End Region

#Region "Methods"

    Public Overrides Sub Load()
      EnableEntitySecurity = Target.IsSecurable
      CopyParentAclOnCreate = Target.IsParentSecurityCopied
      CreatorPermissions = GetCreatorPermissions()
      ' Allow and Deny are reached through PrivilegeUIO, so the object in CreatorAce must be a
      ' PrivilegeUIO at run time or DirectCast throws InvalidCastException.
      DirectCast(CreatorAce, PrivilegeUIO).Allow = Target.CreatorAllowed
      DirectCast(CreatorAce, PrivilegeUIO).Deny = Target.CreatorDenied
    End Sub

    ''' <summary>
    ''' Saves this instance
    ''' </summary>
    Public Overrides Sub Save()
      Target.IsSecurable = EnableEntitySecurity
      Target.IsParentSecurityCopied = CopyParentAclOnCreate
      Target.CreatorAllowed = DirectCast(CreatorAce, PrivilegeUIO).Allow
      Target.CreatorDenied = DirectCast(CreatorAce, PrivilegeUIO).Deny
    End Sub

    ''' <summary>
    ''' Reads the edited property rather than Target, so it follows the current value of
    ''' EnableEntitySecurity.
    ''' </summary>
    Public Function IsEntitySecurityEnabled() As Boolean
      Return EnableEntitySecurity
    End Function

    Private Function GetCreatorPermissions() As PermissionCollectionUIO
      ' Asks the entity service for the list of permissions; on error the response error goes to
      ' RuleViolationManager.Throw before mapping.
      Dim svcResultPermissionCollection = _entityService.ListPermissions()
      If svcResultPermissionCollection.HasError Then
        RuleViolationManager.Throw(svcResultPermissionCollection.Error)
      End If

      ' AutoMapper converts the service data into the UI collection type.
      Return AutoMapper.Mapper.Map(Of PermissionCollectionUIO)(svcResultPermissionCollection.Data)
    End Function

#End Region

  End Class

  <ResourceAssignment(GetType(Web.Resources.Features), "EntityType")>
  Public Class EntityTypeGeneralFeature
    Inherits Feature(Of EntityTypeUIO)

#Region "Constructors"

    Public Sub New(target As TargetContext)
      MyBase.New(target)
    End Sub

#End Region

#Region "Properties"

    <Editors.Modifiers.Order(1)>
    <Editors.Modifiers.Required>
    <StringEditor(Max:=50)>
    <Modifiers.MapErrorCodes(3)>
    Public Property Name As String

    <Editors.Modifiers.Order(2)>
    <Editors.Modifiers.Required>
    <Editors.Modifiers.CustomID>
    <StringEditor(Max:=50)>
    <Modifiers.MapErrorCodes(0)>
    Public Property CustomID As String

    <Editors.Modifiers.Order(3)>
    <Editors.Modifiers.Required>
    <IconEditor()>
    <Modifiers.MapErrorCodes(2)>
    Public Property Icon As String

    <Editors.Modifiers.Order(4)>
    <TextAreaEditor(Max:=1000)>
    <Modifiers.MapErrorCodes(1)>
    Public Property Description As String

    <Editors.Modifiers.Order(1)>
    <BooleanEditor()>
    Public Property IsRoot As Boolean

    <Editors.Modifiers.Order(2)>
    <BooleanEditor()>
    Public Property ShowInCreatePanel As Boolean

    <Editors.Modifiers.Order(3)>
    <DocumentTypeSelectorEditor("DefaultDocTypeName", "FallbackDocTypeName")>
    <Modifiers.MapErrorCodes(4)>
    Public Property DefaultDocTypeId As Integer?

    Public Property DefaultDocTypeName As String

    Public Property FallbackDocTypeName As String

    <Editors.Modifiers.Order(1)>
    <Modifiers.Ignore("IsCreateOrDialog", True)>
    <ExplorerModel.CanvasEditor(LorroZa.Services.Canvas.CanvasType.Create)>
    Public Property CreateDialog As System.Guid?

    <Editors.Modifiers.Order(2)>
    <Modifiers.Ignore("IsCreateOrDialog", True)>
    <ExplorerModel.CanvasEditor(LorroZa.Services.Canvas.CanvasType.Dialog)>
    Public Property PropertiesDialog As System.Guid?

#End Region

#Region "Methods"

    Public Overrides Sub Load()
      CustomID = Target.CustomId
      Description = Target.Description
      Name = Target.Name
      Icon = Target.Icon
      CreateDialog = Target.CreateCanvasId
      PropertiesDialog = Target.PropertiesCanvasId
      IsRoot = Target.IsRoot
      ShowInCreatePanel = Target.IsShortcut
      DefaultDocTypeId = Target.DefaultDocTypeId
      DefaultDocTypeName = Target.DefaultDocTypeName
      FallbackDocTypeName = Target.FallbackDocTypeName
    End Sub

    ''' <summary>
    ''' CreateDialog and PropertiesDialog are loaded but not written back here, unlike the other
    ''' properties.
    ''' </summary>
    Public Overrides Sub Save()
      Target.CustomId = CustomID
      Target.Description = Description
      Target.Name = Name
      Target.Icon = Icon
      Target.IsRoot = IsRoot
      Target.IsShortcut = ShowInCreatePanel
      Target.DefaultDocTypeId = DefaultDocTypeId
      Target.DefaultDocTypeName = DefaultDocTypeName
      Target.FallbackDocTypeName = FallbackDocTypeName
    End Sub

    Public Function IsCreateOrDialog() As Boolean
      ' True when the arbiter still requires a create, or when its IsDialog property is True; the
      ' dialog editors above name this method.
      Return Arbiter.IsCreateRequired OrElse Arbiter.Properties.GetValue(Of Boolean)("IsDialog")
    End Function

#End Region

  End Class
End Namespace
