' Signals an account not yet approved, passing UnauthorizedException the ACCOUNT_UNAPPROVED icon,
' tagline, title and text resources in that order.
Imports LorroZa.Web.Resources

Public Class AccountNotApprovedException
    Inherits UnauthorizedException

    Public Sub New()
        MyBase.New(
            MessageScreen.ACCOUNT_UNAPPROVED_ICON,
            MessageScreen.ACCOUNT_UNAPPROVED_TAGLINE,
            MessageScreen.ACCOUNT_UNAPPROVED_TITLE,
            MessageScreen.ACCOUNT_UNAPPROVED_TEXT
        )
    End Sub

End Class
