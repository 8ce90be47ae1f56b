' Builds and sends one SMTP message from the settings passed in and the properties set on the
' instance. Send creates the SmtpClient and the MailMessage, validating settings and properties as
' each is built, and disposes both afterwards. SendAsync queues SendTask on TaskManager, which
' runs Send inside its own session and transaction and only logs failures. Because the properties
' are read when the task runs, changes made after SendAsync still affect the mail that is sent.
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports log4net
Imports System.Threading
Imports Sydatra.Core.Tasks
Imports Sydatra.Services
Imports System.Collections.Generic

Namespace Global.Sydatra.Core.Mail
Public NotInheritable Class MailClient

#Region " Fields "

  Private Shared ReadOnly Log As ILog = LogManager.GetLogger (GetType (MailClient))

  Private ReadOnly Settings As IMailSettings

#End Region


#Region " Properties "

  Public Property SendTo() As String


  Public Property SendCC() As String


  Public Property Subject() As String


  Public Property Body() As String


  Public Property IsBodyHtml() As Boolean = True


  Public Property UserAgent() As String


  ''' <summary>
  ''' Disposing the message after sending also disposes the attachments added from this list.
  ''' </summary>
  Public ReadOnly Property Attachments() As New List(Of Attachment)


#End Region


#Region " Construction "


  Public Sub New (ByVal settings As IMailSettings)
    Me.Settings = settings
  End Sub

#End Region


#Region " Methods "

  Public Sub Send()

    Using client = CreateClient()
      Using message = CreateMessage()
        client.Send (message)
      End Using
    End Using

  End Sub


  Public Sub SendAsync()
    TaskManager.QueueTask (AddressOf SendTask)
  End Sub

#End Region

#Region " Private methods "

  Public Shared Function IsValidAddress (ByVal email As String) As Boolean
    Try
      Dim addr = New MailAddress (email)
      ' Only a bare address passes. A display-name form parses, but its Address part differs from
      ' the input, so it returns False.
      Return [String].Equals (addr.Address, email, StringComparison.OrdinalIgnoreCase)
    Catch ex As Exception
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Splits on commas and semicolons, trims each entry, and keeps the first of any case-insensitive
  ''' duplicates in their original order, so "p; P,q ;" yields p and q. Empty or Nothing input gives
  ''' an empty list.
  ''' </summary>
  Public Shared Function ToAddressList (ByVal addrs As String) As List (Of String)
    Dim lst = New List (Of String)()
    Dim uqs = New HashSet (Of String) (StringComparer.OrdinalIgnoreCase)

    If Not [String].IsNullOrWhiteSpace (addrs) Then
      For Each addr In addrs.Split ({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        If Not [String].IsNullOrWhiteSpace (addr) Then

          addr = addr.Trim()

          If uqs.Add (addr) Then
            lst.Add (addr)
          End If

        End If
      Next
    End If

    Return lst

  End Function


  Private Function CreateClient() As SmtpClient

    If [String].IsNullOrWhiteSpace (Settings.Server) Then
      Throw New InvalidOperationException ("Mail 'Server' property is not set.")
    End If

    If [String].IsNullOrWhiteSpace (Settings.From) Then
      Throw New InvalidOperationException ("Mail 'From' property is not set.")
    End If

    Dim client = New SmtpClient (Settings.Server, Settings.Port)
    client.DeliveryMethod = SmtpDeliveryMethod.Network
    client.EnableSsl = Settings.EnableSSL
    ' Settings.Timeout is in seconds while SmtpClient expects milliseconds, so 30 becomes 30000.
    client.Timeout = Settings.Timeout * 1000
    client.UseDefaultCredentials = False

    ' Credentials are set only when a user name is configured. Otherwise the connection is made
    ' without credentials, because default credentials are switched off.
    If Not [String].IsNullOrWhiteSpace (Settings.Username) Then
      client.Credentials = New NetworkCredential (Settings.Username, Settings.Password)
    End If

    Return client

  End Function


  Private Function CreateMessage() As MailMessage

    ' Either recipient list may be empty, but not both.
    If [String].IsNullOrWhiteSpace (Me.SendTo) AndAlso [String].IsNullOrWhiteSpace (Me.SendCC) Then
      Throw New InvalidOperationException ("Mail 'SendTo' and 'SendCC' properties are not set.")
    End If

    If [String].IsNullOrWhiteSpace (Me.Subject) Then
      Throw New InvalidOperationException ("Mail 'Subject' property is not set.")
    End If

    If [String].IsNullOrWhiteSpace (Me.Body) Then
      Throw New InvalidOperationException ("Mail 'Body' property is not set.")
    End If

    Dim message = New MailMessage()
    message.From = New MailAddress (Settings.From)

    If Not [String].IsNullOrWhiteSpace (Me.SendTo) Then
      ' The normalised comma-separated list lets one Add call register each address.
      message.[To].Add (NormalizeAddressList (Me.SendTo))
    End If

    If Not [String].IsNullOrWhiteSpace (Me.SendCC) Then
      message.CC.Add (NormalizeAddressList (Me.SendCC))
    End If

    If Not [String].IsNullOrWhiteSpace (Me.UserAgent) Then
      message.Headers.Add ("User-Agent", Me.UserAgent)
    End If

    message.Subject = Me.Subject
    message.SubjectEncoding = Encoding.UTF8
    message.Body = Me.Body
    message.BodyEncoding = Encoding.UTF8
    message.IsBodyHtml = Me.IsBodyHtml

    For Each item In Me.Attachments
      message.Attachments.Add (item)
    Next

    If Not [String].IsNullOrWhiteSpace (Settings.ReplyTo) Then
      message.ReplyToList.Add (NormalizeAddressList (Settings.ReplyTo))
    End If

    message.DeliveryNotificationOptions = DeliveryNotificationOptions.None
    Return message

  End Function


  Private Shared Function NormalizeAddressList (ByVal addrs As String) As String
    Return [String].Join (",", ToAddressList (addrs))
  End Function


  ''' <summary>
  ''' Runs when TaskManager executes it. The session and transaction wrappers bind a session only if
  ''' none is current. Exceptions are logged and not rethrown, so the caller of SendAsync never sees
  ''' a failure.
  ''' </summary>
  Private Sub SendTask()
    Try

      Using session = New CoreSession ()
        Using transaction = New CoreTransaction()
          Send()
        End Using
      End Using

    Catch ex As Exception
      Log.Error ("Failed to send email!", ex)
    End Try
  End Sub

#End Region


End Class
End Namespace
