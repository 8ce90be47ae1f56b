' Signals a missing role; the role name goes on as the single message parameter alongside the
' ACCOUNT_REQUIRES_ROLE screen resources.
Imports LorroZa.Web.Resources

Public Class RoleRequiredException
    Inherits UnauthorizedException

    Public Sub New(role As String)
        MyBase.New(
            MessageScreen.ACCOUNT_REQUIRES_ROLE_ICON,
            MessageScreen.ACCOUNT_REQUIRES_ROLE_TAGLINE,
            MessageScreen.ACCOUNT_REQUIRES_ROLE_TITLE,
            MessageScreen.ACCOUNT_REQUIRES_ROLE_TEXT,
            {role}
        )
    End Sub

End Class
