' Signals a locked account; its only constructor hands UnauthorizedException the ACCOUNT_LOCKED
' icon, tagline, title and text, in that order.
Imports LorroZa.Web.Resources

Public Class AccountLockedException
    Inherits UnauthorizedException

    Public Sub New()
        MyBase.New(
            MessageScreen.ACCOUNT_LOCKED_ICON,
            MessageScreen.ACCOUNT_LOCKED_TAGLINE,
             MessageScreen.ACCOUNT_LOCKED_TITLE,
            MessageScreen.ACCOUNT_LOCKED_TEXT
        )
    End Sub

End Class
