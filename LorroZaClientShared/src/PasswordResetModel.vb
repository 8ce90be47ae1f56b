' Carries a password reset; only the new password is required, and Code and Description are
' unvalidated.
Imports System.ComponentModel.DataAnnotations

Public Class PasswordResetModel

#Region "Properties"

    Public Property Code As String

    <Required()>
    <Display(Name:="New Password")>
    Public Property NewPassword As String

    Public Property Description As String

#End Region

End Class
