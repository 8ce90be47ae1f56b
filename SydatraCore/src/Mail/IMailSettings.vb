Namespace Mail
''' <summary>
''' E-mail Settings Interface
''' </summary>
Public Interface IMailSettings

#Region "Properties"

    ''' <summary>
    ''' Gets the SMTP server.
    ''' </summary>
    ReadOnly Property Server As String

    ''' <summary>
    ''' Gets the SMTP port.
    ''' </summary>
    ReadOnly Property Port As Integer

    ''' <summary>
    ''' Gets a value indicating whether the SMTP uses SSL.
    ''' </summary>
    ReadOnly Property EnableSSL As Boolean

    ''' <summary>
    ''' Gets how long (in seconds) before a timeout will occur.
    ''' </summary>
    ReadOnly Property Timeout As Integer

    ''' <summary>
    ''' Gets the username or email of the sender e-mail account.
    ''' </summary>
    ReadOnly Property Username As String

    ''' <summary>
    ''' Gets the password of the sender e-mail account.
    ''' </summary>
    ReadOnly Property Password As String

    ''' <summary>
    ''' Gets the email from which the message will be sent.
    ''' </summary>
    ReadOnly Property From As String

    ''' <summary>
    ''' Gets the email where responses will be sent to.
    ''' </summary>
    ReadOnly Property ReplyTo As String

#End Region

End Interface
End Namespace
