Imports System.Runtime.Serialization
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security
Imports LorroZa.Core.Settings

Namespace Notifications

    ''' <summary>
    ''' Represents global (organization-specific) mail settings.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.2/Core", Name:="MailServerSettings")>
    Public NotInheritable Class MailServerSettings
        Implements IMailSettings

        ''' <summary>
        ''' The default maximum number of outgoing e-mail recipients.
        ''' </summary>
        Private Const MAX_RECIPIENTS As Integer = 50

        '.. Static

        ''' <summary>
        ''' The SystemSetting ID that is associated with saving and loading this object.
        ''' </summary>
        Private Const SETTING_ID As String = "mail.server.settings"


        '.. Properties

        <DataMember(Order:=1)>
        Public Property Server As String Implements IMailSettings.Server

        ''' <summary>
        ''' A newly created object gets these defaults: port 25, no SSL and a timeout of 90.
        ''' </summary>
        <DataMember(Order:=2)>
        Public Property Port As Integer = 25 Implements IMailSettings.Port

        <DataMember(Order:=3)>
        Public Property UseSSL As Boolean = False Implements IMailSettings.EnableSSL

        <DataMember(Order:=4)>
        Public Property Username As String Implements IMailSettings.Username

        ''' <summary>
        ''' Only the encrypted text is serialized, under the member name Password. Changing that
        ''' name stops saved settings from loading this value.
        ''' </summary>
        <DataMember(Order:=5, Name:="Password")>
        Private Property PasswordX As String

        <DataMember(Order:=6)>
        Public Property From As String Implements IMailSettings.From

        <DataMember(Order:=7)>
        Public Property ReplyTo As String Implements IMailSettings.ReplyTo

        <DataMember(Order:=8)>
        Public Property Timeout As Integer = 90 Implements IMailSettings.Timeout

        ''' <summary>
        '''  Gets or sets the maximum number of allowed e-mail recipients.
        ''' </summary>
        <DataMember(Order:=9)>
        Public Property MaxRecipients As Integer = MAX_RECIPIENTS

        Public Property Password As String Implements IMailSettings.Password
            Get
                ' Decrypts on every read. When nothing is stored, this returns Nothing without
                ' calling Decrypt.
                Return If(Me.PasswordX Is Nothing, Nothing, Crypto.Decrypt(Me.PasswordX))
            End Get
            Set(value As String)
                ' Blank or whitespace-only input clears the stored password instead of encrypting
                ' it.
                If String.IsNullOrWhiteSpace(value) Then
                    Me.PasswordX = Nothing
                Else
                    Me.PasswordX = Crypto.Encrypt(value)
                End If
            End Set
        End Property

        '.. Helpers

        ''' <summary>
        ''' Return true if the e-mail looks like a valid address.
        ''' </summary>
        ''' <param name="email">The e-mail to test.</param>
        ''' <returns>True if the e-mail looks like a valid address, false if not.</returns>
        Public Shared Function IsValidAddress(ByVal email As String) As Boolean

            Return MailClient.IsValidAddress(email)

        End Function

        ''' <summary>
        ''' Return true if the e-mail domain is allowed in the current whitelist.  If no domains
        ''' are whitelisted, return true.
        ''' </summary>
        ''' <param name="email">The e-mail address.</param>
        ''' <returns>True if the domain is allowed, false if not.</returns>
        Public Shared Function IsValidDomain(ByVal email As String) As Boolean

            '.. Get domain whitelist
            Dim whiteList As String = SystemSetting.GetStringValue("security.email.domain.whitelist")

            '.. If no whitelist is defined, always allow
            If String.IsNullOrWhiteSpace(whiteList) Then Return True

            '.. Check the domain against the whitelist
            For Each dmn As String In whiteList.Splitter({","c, ";"c})
                ' This is a case-insensitive suffix match against each entry separated by a comma
                ' or semicolon: the whole address, or from an at-sign or dot. The first match allows it.
                If email.EndsWith(dmn, StringComparison.OrdinalIgnoreCase) AndAlso (email.Length = dmn.Length OrElse dmn.StartsWith("@") OrElse dmn.StartsWith(".") OrElse "@.".IndexOf(email(email.Length - dmn.Length - 1)) >= 0) Then Return True
            Next

            '.. No match
            Return False

        End Function

        '.. Loading and saving

        Public Shared Function Load() As MailServerSettings

            Dim value As MailServerSettings

            '.. Load setting
            value = SystemSetting.GetObject(Of MailServerSettings)(SETTING_ID)

            '.. If no valid recipient maximum is set, use the default
            If value.MaxRecipients < 1 Then
                value.MaxRecipients = MAX_RECIPIENTS
            End If

            '.. Return results
            Return value

        End Function

        Public Sub Save()

            ' Stored under the same setting ID that Load reads.
            SystemSetting.SetObject(Of MailServerSettings)(SETTING_ID, Me)

        End Sub

    End Class

End Namespace
