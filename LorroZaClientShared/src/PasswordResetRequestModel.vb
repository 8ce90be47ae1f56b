' Carries a required, email-format address for requesting a password reset, plus a Success flag
' defaulting to False.
Imports System.ComponentModel.DataAnnotations
Public Class PasswordResetRequestModel
#Region "Properties"

    <Required()>
    <Display(Name:="Email Address")>
    <EmailAddress()>
    Public Property EmailAddress As String

    Public Property Success As Boolean = False

#End Region
End Class
