' License failures build on UnauthorizedException. LicenseViolationException fills in the
' license-violation icon, tagline and title and flags the message to contact the system
' administrator, while its subclasses supply the text.
Imports LorroZa.Client.Shared.Application
Public Class AccountNotLicensedException : Inherits LicenseViolationException

    Sub New()
        MyBase.New(Web.Resources.MessageScreen.ACCOUNT_NOT_LICENSED_MESSAGE)
    End Sub

End Class

Public Class LicenseNotValidException : Inherits LicenseViolationException

    Sub New(message As String)
        MyBase.New(message)
    End Sub

    Protected Overrides Function FormatMessage(Message As String) As String
        ' Only users in the Administrators role get a link to the license page appended; everyone
        ' else sees the message unchanged.
        If ClientEnvironment.User.Roles.Contains("Administrators") Then
            Return $"{Message} <br/> <br/> Click here to <a href=""{ClientEnvironment.ResolveUrl("~/manage/#/module/licenses")}"">apply a new license</a>."
        End If
        Return Message
    End Function

End Class

Public Class LicenseViolationException : Inherits UnauthorizedException

    Sub New(message As String)
        MyBase.New(Web.Resources.MessageScreen.LICENSE_VIOLATION_ICON, Web.Resources.MessageScreen.LICENSE_VIOLATION_TAGLINE, Web.Resources.MessageScreen.LICENSE_VIOLATION_TITLE, message)
        ' Every license violation, including both subclasses above, asks the user to contact the
        ' system administrator.
        MessageData.ShouldContactSystemAdministrator = True
    End Sub

End Class
