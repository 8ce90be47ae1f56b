' Holds one domain's directory synchronization settings: host, port, bind credentials, search
' filters and the directory attribute names to read for groups and users. Directory connections
' are built by turning a DN into an LDAP path with GetPath and opening it with CreateEntry, which
' binds with the stored credentials when both are present. GetBaseEntry looks up the base DN from
' rootDSE the first time and keeps it in BaseDN, so later calls and IsValidMemberDN use that
' stored value. The password is kept only in encrypted form and passes through Crypto on every
' read and write.
Option Explicit On

Imports System.DirectoryServices

Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Logging

Namespace Security

    ''' <summary>
    '''   Directory synchronization settings for a domain.
    ''' </summary>
    Public Class SyncSettings
        Inherits AuditInfoBase(Of SyncSettings, Guid)

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of SyncSettings)

        ''' <summary>
        ''' Placeholder that user and group filters must contain; IsValidFilter checks for it.
        ''' </summary>
        Public Const FILTER_NAME As String = "[name]"


        Public Sub New()

        End Sub

        ''' <summary>
        ''' Defaults for a new domain: port 389, filters of "sAMAccountName=[name]", and the
        ''' attribute names from the Literals region. HostName, Username, password and BaseDN stay
        ''' unset, so connections use the default path and context until they are filled in.
        ''' </summary>
        Public Sub New(domainName As String)
            Me.DomainName = domainName
            Me.IsEnabled = True
            Me.HostPort = HOST_PORT
            Me.GroupFilter = "sAMAccountName=" & FILTER_NAME
            Me.GroupDescription = GROUP_DESC
            Me.GroupMember = GROUP_MEMBER
            Me.GroupMemberAdd = True
            Me.GroupMemberApprove = True
            Me.UserFilter = "sAMAccountName=" & FILTER_NAME
            Me.UserAccount = USER_NAME
            Me.UserDescription = USER_DESC
            Me.UserEmail = USER_EMAIL
            Me.UserFirstName = USER_FIRST_NAME
            Me.UserLastName = USER_LAST_NAME
            Me.UserTitle = USER_TITLE
            Me.UserDepartment = USER_DEPARMENT
        End Sub


#Region " Properties "

        Public Overridable Property DomainName As String
        Public Overridable Property BaseDN As String
        Public Overridable Property IsEnabled As Boolean

        Public Overridable Property HostName As String
        Public Overridable Property HostPort As Integer?
        Public Overridable Property Username As String
        Protected Overridable Property PasswordX As String
        Public Overridable Property GroupFilter As String
        Public Overridable Property GroupDescription As String
        Public Overridable Property GroupMember As String
        Public Overridable Property GroupMemberAdd As Boolean
        Public Overridable Property GroupMemberApprove As Boolean

        Public Overridable Property UserFilter As String
        Public Overridable Property UserAccount As String
        Public Overridable Property UserDescription As String
        Public Overridable Property UserEmail As String
        Public Overridable Property UserFirstName As String
        Public Overridable Property UserLastName As String
        Public Overridable Property UserTitle As String
        Public Overridable Property UserDepartment As String

        Public Overridable Property UserSyncAtLogin As Boolean

        ''' <summary>
        ''' The stored value is always the encrypted form, so every read runs Crypto.Decrypt. A
        ''' blank or whitespace-only value clears the stored value instead of encrypting it, after
        ''' which this returns Nothing and HasPassword is False.
        ''' </summary>
        Public Overridable Property Password As String
            Get
                Return If(PasswordX Is Nothing, Nothing, Crypto.Decrypt(PasswordX))
            End Get
            Set(value As String)
                If String.IsNullOrWhiteSpace(value) Then
                    PasswordX = Nothing
                Else
                    PasswordX = Crypto.Encrypt(value)
                End If
            End Set
        End Property

        Public Overridable ReadOnly Property HasPassword As Boolean
            Get
                Return (Not String.IsNullOrWhiteSpace(PasswordX))
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' The base DN is looked up only while BaseDN is blank, and the result is written back so
        ''' later calls skip the rootDSE query. If that lookup finds nothing, BaseDN stays Nothing
        ''' and the path falls back to the host alone, or to an empty path when no host is set.
        ''' </summary>
        Public Overridable Function GetBaseEntry() As DirectoryEntry

            If (String.IsNullOrWhiteSpace(Me.BaseDN)) Then
                Me.BaseDN = GetBaseDN()
            End If

            Return CreateEntry(GetPath(Me.BaseDN))
        End Function

        Public Overridable Function GetEntry(dn As String) As DirectoryEntry
            Return CreateEntry(GetPath(dn))
        End Function

        ''' <summary>
        ''' Compares BaseDN with the value DN.ToString("DC") produces for the member, ignoring case.
        ''' It gives False for a real member while BaseDN is still unset, so GetBaseEntry should run
        ''' first.
        ''' </summary>
        Public Overridable Function IsValidMemberDN(memberDN As String) As Boolean
            Dim dn = New DN(memberDN).ToString("DC")
            Return String.Equals(Me.BaseDN, dn, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' String.IndexOf(String) compares using the current culture, and a Nothing filter throws
        ''' rather than returning False.
        ''' </summary>
        Public Shared Function IsValidFilter(filter As String) As Boolean
            Return (filter.IndexOf(FILTER_NAME) >= 0)
        End Function

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Username and Password must both be non-blank to bind with them. Otherwise the entry
        ''' opens under the process's own security context. Reading Password here decrypts the
        ''' stored value.
        ''' </summary>
        Private Function CreateEntry(path As String) As DirectoryEntry

            If Log.IsDebugEnabled Then Log.DebugFormat("path = [{0}]", path)

            If String.IsNullOrWhiteSpace(Me.Username) OrElse String.IsNullOrWhiteSpace(Me.Password) Then
                Return New DirectoryEntry(path)
            End If

            Return New DirectoryEntry(path, Me.Username, Me.Password)
        End Function

        Private Function GetBaseDN() As String

            Dim path = GetPath("rootDSE")

            Using rootEntry = CreateEntry(path)
                ' Loads only the defaultNamingContext attribute, so the Contains check sees
                ' whether the server returned it.
                rootEntry.RefreshCache({DNC})
                If (Not rootEntry.Properties.Contains(DNC)) Then Return Nothing
                Return CStr(rootEntry.Properties(DNC).Value)
            End Using

        End Function

        Private Function GetPath(dn As String) As String

            Dim buf = New System.Text.StringBuilder

            If (Not String.IsNullOrWhiteSpace(Me.HostName)) Then

                ' LDAP://[server[:port]][/[<DN>]]
                buf.Append("LDAP://").Append(Me.HostName)

                If Me.HostPort.HasValue Then
                    buf.Append(":").Append(Me.HostPort.Value)
                End If

                If (Not String.IsNullOrWhiteSpace(dn)) Then
                    buf.Append("/").Append(dn)
                End If

            Else

                ' LDAP[://<DN>]
                If (Not String.IsNullOrWhiteSpace(dn)) Then

                    buf.Append("LDAP://").Append(dn)

                End If

            End If

            Return buf.ToString()
        End Function

#End Region


#Region " Public Shared Methods "

        ''' <summary>
        ''' The "domain" parameter of each named query is bound to the domain name passed in.
        ''' </summary>
        Public Shared Function Exists(domainName As String) As Boolean
            Return GetQuery("SyncSettings.Exists") _
                .SetString("domain", domainName) _
                .Exists()
        End Function

        Public Overloads Shared Function Load(domainName As String) As SyncSettings
            Return GetQuery("SyncSettings.Load") _
                .SetString("domain", domainName) _
                .Result(Of SyncSettings)()
        End Function

        Public Shared Function List() As IEnumerable(Of SyncSettings)
            Return GetQuery("SyncSettings.List") _
                .List(Of SyncSettings)()
        End Function

#End Region


#Region " Literals "

        Private Const DNC As String = "defaultNamingContext"
        Private Const HOST_PORT As Integer = 389

        Private Const GROUP_NAME As String = "sAMAccountName"
        Private Const GROUP_DESC As String = "description"
        Private Const GROUP_MEMBER As String = "member"

        Private Const USER_NAME As String = "sAMAccountName"
        Private Const USER_DESC As String = "description"
        Private Const USER_EMAIL As String = "mail"
        Private Const USER_FIRST_NAME As String = "givenName"
        Private Const USER_LAST_NAME As String = "sn"
        Private Const USER_TITLE As String = "title"
        Private Const USER_DEPARMENT As String = "department"

#End Region

#Region " Error Codes "

        Public Const DOMAIN_FAILURE As Int32 = &H8007054B
        Public Const HOST_FAILURE As Int32 = &H8007203A
        Public Const LOGIN_FAILURE As Int32 = &H8007052E

#End Region

    End Class

End Namespace
