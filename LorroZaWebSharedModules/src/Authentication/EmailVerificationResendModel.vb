' Form model for resending an email verification: a required, format-checked address and a Success
' flag that starts False.
Imports System.ComponentModel.DataAnnotations

Namespace Authentication
    Public Class EmailVerificationResendModel
        Inherits AccountBaseModel

        <Required, Display(Name:="Email Address"), EmailAddress>
        Public Property EmailAddress As String

        Public Property Success As Boolean = False

    End Class
End Namespace
