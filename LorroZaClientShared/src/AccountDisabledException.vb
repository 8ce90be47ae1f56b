' Signals a disabled account by passing UnauthorizedException the ACCOUNT_DISABLED icon, tagline,
' title and text from MessageScreen, in that order.
Imports LorroZa.Web.Resources

Public Class AccountDisabledException
    Inherits UnauthorizedException

    Public Sub New()
        MyBase.New(
            MessageScreen.ACCOUNT_DISABLED_ICON,
            MessageScreen.ACCOUNT_DISABLED_TAGLINE,
            MessageScreen.ACCOUNT_DISABLED_TITLE,
            MessageScreen.ACCOUNT_DISABLED_TEXT
        )
    End Sub
End Class
