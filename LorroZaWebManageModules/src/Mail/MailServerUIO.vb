' Holds the mail server settings as plain editable properties. MailServerArbiter fills it from the
' settings DTO on Load and copies it back field for field on Commit.
Imports System.ComponentModel.DataAnnotations

Namespace Mail
Public Class MailServerUIO
    Public Sub New()
    End Sub

    Public Property Server As String
    Public Property Port As Integer
    Public Property UseSSL As Boolean = False
    Public Property Username As String
    Public Property Password As String
    Public Property From As String
    Public Property ReplyTo As String
    Public Property Timeout As Integer
    Public Property MaxRecipients As Integer
End Class
End Namespace
