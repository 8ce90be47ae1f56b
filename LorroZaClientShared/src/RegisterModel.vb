' Carries registration input; all three fields are required, the user name is capped at 50
' characters and the email must be well formed.
Imports System.ComponentModel.DataAnnotations

Public Class RegisterModel

#Region "Properties"

    <Required()>
    <Display(Name:="User Name")>
    <StringLength(50)>
    Public Property UserName As String

    <Required()>
    Public Property Password As String

    <Required>
    <Display(Name:="Email Address")>
    <EmailAddress()>
    Public Property EmailAddress As String

#End Region

End Class
