' Signals insufficient privilege, passing UnauthorizedException the ACCOUNT_INSUFFICENT_PRIVILEGE
' icon, tagline, title and text from MessageScreen in that order.
Imports LorroZa.Web.Resources

Public Class PrivilegeRequiredException
    Inherits UnauthorizedException

    Public Sub New()
        MyBase.New(
            MessageScreen.ACCOUNT_INSUFFICENT_PRIVILEGE_ICON,
            MessageScreen.ACCOUNT_INSUFFICENT_PRIVILEGE_TAGLINE,
            MessageScreen.ACCOUNT_INSUFFICENT_PRIVILEGE_TITLE,
            MessageScreen.ACCOUNT_INSUFFICENT_PRIVILEGE_TEXT
        )
    End Sub

End Class
