' Message-screen exceptions for resources that cannot be used: not found, inactive, permission
' denied, file move denied, and in the recycle bin. Each one passes the forbidden-sign icon with a
' fixed tagline and title to UnauthorizedException, and builds its text from resource strings or a
' formatted argument.
Imports LorroZa.Client.Shared.My.Resources

Public Class ResourceNotFoundException : Inherits UnauthorizedException
    Sub New()
        ' Without a path, the text comes from the Inaccessible_NotFound resource. The overload
        ' below names the missing file instead, for example "Resource not found: a.txt".
        MyBase.New("SIGN_FORBIDDEN.PNG", "Not Found", "Resource Not Found", Resources.Inaccessible_NotFound)
    End Sub

    Sub New(filePath As String)
        MyBase.New("SIGN_FORBIDDEN.PNG", "Not Found", "Resource Not Found", String.Format("Resource not found: {0}", filePath))
    End Sub

End Class


Public Class ResourceInactiveException : Inherits UnauthorizedException
    Sub New(resourceTypeName As String)
        ' String.Format puts the resource type name into the resource text.
        MyBase.New("SIGN_FORBIDDEN.PNG", "Resource Inactive", "Resource Inactive", String.Format(Resources.Inaccessible_Inactive, resourceTypeName))
    End Sub
End Class


Public Class ResourcePermissionDenied : Inherits UnauthorizedException
    Sub New(permissionName As String)
        MyBase.New("SIGN_FORBIDDEN.PNG", "Permission Denied", "Permission Denied", String.Format(Resources.Unauthorized_PermissionDenied, permissionName))
        ' This is the only exception in this file that sets Redirects to False.
        Me.Redirects = False
    End Sub
End Class


Public Class ResourceFileMovePermissionDeniedException : Inherits UnauthorizedException
    Sub New()
        MyBase.New("SIGN_FORBIDDEN.PNG", "File Move Permission Denied", "File Move Permission Denied", Web.Resources.MessageScreen.RESOURCE_PERMISSION_DENIED_MOVE_FILE_TEXT)
    End Sub
End Class


Public Class ResourceRecycleBinException : Inherits UnauthorizedException
    Sub New(resourceTypeName As String)
        MyBase.New("SIGN_FORBIDDEN.PNG", "Entity In Recycle Bin", "Entity In Recycle Bin", String.Format(Resources.Inaccessible_RecycleBin, resourceTypeName))
    End Sub
End Class
