Imports LorroZa.Web.Shared.Modules.Security

Namespace EntityTypes
    ''' <summary>
    ''' Web-side description of an entity type. CreatorAllowed and CreatorDenied are permission
    ''' bitmasks and stay 0 unless set. The nullable ids and canvas ids are Nothing when not set; a
    ''' Nothing ViewID means the list of children is shown by default. ACL and Permissions have no
    ''' initializer and stay Nothing until assigned.
    ''' </summary>
    Public NotInheritable Class EntityTypeUIO
        ' / <summary>
        ' / The security information for the entity type.
        ' / </summary>
        Public Property ACL As AclUIO

        ' / <summary>
        ' / The id of the canvas to use when creating entities of this type
        ' / </summary>
        Public Property CreateCanvasId As Guid?

        ' / <summary>
        ' / The bitmask of permissions allowed by default for the creator
        ' / </summary>
        Public Property CreatorAllowed As Integer

        ' / <summary>
        ' / The bitmask of permissions denied by default for the creator
        ' / </summary>
        Public Property CreatorDenied As Integer

        ' / <summary>
        ' / The custom id of this entity type
        ' / </summary>
        Public Property CustomId As String

        ' / <summary>
        ' / The description of the entity type
        ' / </summary>
        Public Property Description As String

        ' / <summary>
        ' / The id of the default document type for this entity type
        ' / </summary>
        Public Property DefaultDocTypeId As Integer?

        ' / <summary>
        ' / The name of the default document type for this entity type
        ' / </summary>
        Public Property DefaultDocTypeName As String

        ' / <summary>
        ' / The name of the fallback document type for this entity type
        ' / </summary>
        Public Property FallbackDocTypeName As String

        ' / <summary>
        ' / The icon to display for alerts of this entity type
        ' / </summary>
        Public Property Icon As String

        ' / <summary>
        ' / Identity property, do not expose or change.
        ' / </summary>
        Public Property ID As Integer?

        ' / <summary>
        ' / Determines whether the security of EntityType entity is copied from its parent entity or not.
        ' / </summary>
        Public Property IsParentSecurityCopied As Boolean

        ' / <summary>
        ' / A boolean value denoting whether or not the current entity type is root
        ' / or not. Only system administrators have authority to update or delete entity types
        ' / that are root entities.
        ' / </summary>
        Public Property IsRoot As Boolean

        ' / <summary>
        ' / Whether or not instances of this type can have their security adjusted.
        ' / </summary>
        Public Property IsSecurable As Boolean

        ' / <summary>
        ' / A flag denoting that entities of this type are a "shortcut," which means
        ' / the entity itself represnets a child of another entity, rather than a physical
        ' / child.
        ' / </summary>
        Public Property IsShortcut As Boolean

        ' / <summary>
        ' / The type of entity this is
        ' / </summary>
        Public Property Name As String

        ' / <summary>
        ' / A collection of permissions defined for this entity type 
        ' / </summary>
        Public Property Permissions As PermissionCollectionUIO

        ' / <summary>
        ' / The id of the canvas to use for viewing and modifying the properties of existing
        ' / entities of this type.
        ' / </sumamry>
        Public Property PropertiesCanvasId As Guid?

        ' / <summary>
        ' / The id of the root folder for entities of this type
        ' / </summary>
        Public Property RootFolderId As Integer?

        ' / <summary>
        ' / The id of the view to display for this entity type, null if user should 
        ' / always see the list of children by default
        ' / </summary>
        Public Property ViewID As Integer?
    End Class
End Namespace
