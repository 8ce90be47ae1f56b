''' <summary>
''' Signals that account registration is turned off, and fills the message screen's icon, tagline,
''' title and text from the MessageScreen resources.
''' </summary>
Public Class AccountRegistrationDisabledException : Inherits UnauthorizedException

    Sub New()
        MyBase.New(Web.Resources.MessageScreen.ACCOUNT_REGISTRATION_DISABLED_ICON, Web.Resources.MessageScreen.ACCOUNT_REGISTRATION_DISABLED_TAGLINE, Web.Resources.MessageScreen.ACCOUNT_REGISTRATION_DISABLED_TITLE, Web.Resources.MessageScreen.ACCOUNT_REGISTRATION_DISABLED_TEXT)
    End Sub

End Class
