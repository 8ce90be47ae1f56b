' Wraps an access control model for a dialog, built either from an ACL type or from one securable
' object.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra
Imports LorroZa.Web
Imports LorroZa.Models.Common
Imports LorroZa.Models.Security
Imports LorroZa.Core
Imports LorroZa.Core.Security

Namespace EntityTypes
    Public Class EntityTypeAclDialog

        Public Property ACL As AclModel

        Public Sub New(aclType As ACLType)
            ACL = New AclModel(aclType)
        End Sub

        Public Sub New(securable As ISecurable)
            ACL = New AclModel(securable)
        End Sub

    End Class
End Namespace
