' Carries login credentials; both are required and the user name is capped at 50 characters.
Imports System.ComponentModel.DataAnnotations

Public Class LoginModel
#Region "Properties"

    <Required()>
    <Display(Name:="User Name")>
    <StringLength(50)>
    Public Property UserName As String

    <Required()>
    Public Property Password As String

#End Region

End Class
