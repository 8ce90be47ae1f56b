' Defines a license-violation exception whose message is always the fixed MessageScreen
' user-not-licensed text.
Imports Sydatra.Client
Imports LorroZa.Web.Resources

Public Class UserNotLicensedException
    Inherits LicenseViolationException

    Public Sub New()
        MyBase.New(MessageScreen.USER_NOT_LICENSED_MESSAGE)
    End Sub

End Class
