' Signals an unverified account, passing UnauthorizedException the ACCOUNT_UNVERIFIED icon,
' tagline, title and text resources from MessageScreen in that order.
Imports LorroZa.Web.Resources

Public Class AccountUnverifiedException
    Inherits UnauthorizedException

    Public Sub New()
        MyBase.New(
            MessageScreen.ACCOUNT_UNVERIFIED_ICON,
            MessageScreen.ACCOUNT_UNVERIFIED_TAGLINE,
            MessageScreen.ACCOUNT_UNVERIFIED_TITLE,
            MessageScreen.ACCOUNT_UNVERIFIED_TEXT
        )
    End Sub

End Class
