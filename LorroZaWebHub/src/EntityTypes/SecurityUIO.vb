' Holds an ACL and a permission collection as two settable properties, with no logic or validation
' of its own.
Imports Sydatra.Client
Imports LorroZa.Web.Shared.Modules.Security
Imports LorroZa.Web.Shared.Modules

Namespace EntityTypes

    Public NotInheritable Class SecurityUIO
        Public Property ACL As AclUIO

        Public Property Permissions As PermissionCollectionUIO
    End Class

End Namespace
