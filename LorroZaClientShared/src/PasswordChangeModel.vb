' Carries a password change request; user name, old and new passwords are required, while
' Description is optional and unvalidated.
Imports System.ComponentModel.DataAnnotations

Public Class PasswordChangeModel

#Region "Properties"

    <Required()>
    <Display(Name:="User Name")>
    Public Property Username As String

    <Required()>
    <Display(Name:="Old Password")>
    Public Property OldPassword As String

    <Required()>
    <Display(Name:="New Password")>
    Public Property NewPassword As String

    Public Property Description As String

#End Region

End Class
