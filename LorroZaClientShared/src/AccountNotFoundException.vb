' Signals a missing account with the ACCOUNT_REQUIRED screen resources, the same four values the
' parameterless UnauthorizedException constructor uses.
Imports LorroZa.Web.Resources

Public Class AccountNotFoundException
    Inherits UnauthorizedException

    Public Sub New()
        MyBase.New(
            MessageScreen.ACCOUNT_REQUIRED_ICON,
            MessageScreen.ACCOUNT_REQUIRED_TAGLINE,
            MessageScreen.ACCOUNT_REQUIRED_TITLE,
            MessageScreen.ACCOUNT_REQUIRED_TEXT
        )
    End Sub

End Class
