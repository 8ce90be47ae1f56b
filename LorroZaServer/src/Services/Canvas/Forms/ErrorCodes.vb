Namespace Services.Canvas.Forms

    ''' <summary>
    ''' The codes of the errors that the form services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ErrorCodes
        CanvasListDataRequired
        CanvasParentRequired
        EntityTypeNotFound
        ExecuteExtensionFailure
        ExplorerDataCannotCreate
        ExplorerDataCannotUpdate
        ExtensionLinkNotFound
        ExtensionLinkTargetInvalid
        ExtensionNotFound
        FormLoadExtensionFailure
        FormLoadExtensionLinkNotFound
        FormLoadExtensionLinkTargetInvalid
        InvalidOperation
        ItemNotFound
        MissingRequiredParameter
        PermissionDenied
        ProcessNodeRequired
    End Enum

    ''' <summary>
    ''' The permissions that the forms check on an ACL, as the bits of LorroZa.Services.Security.Permissions.
    ''' </summary>
    Friend Enum CorePermissions
        Read = Global.LorroZa.Services.Security.Permissions.Entity.Read
        Update = Global.LorroZa.Services.Security.Permissions.Entity.EditFormData
        CreateChild = Global.LorroZa.Services.Security.Permissions.Entity.AddChildren
        CreateEntity = Global.LorroZa.Services.Security.Permissions.EntityType.CreateEntity
    End Enum

    ''' <summary>
    ''' The codes that a form's actions answer where the user's licence is read only (SecurityManager.CheckReadOnly).
    ''' </summary>
    Friend Enum LogCode
        CanvasOpened
    End Enum

End Namespace
