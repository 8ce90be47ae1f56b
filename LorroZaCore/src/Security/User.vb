' Models a login account as an Identity of type User, with audited profile fields, account status
' flags and lazily created preferences and properties. The preferences and properties are stored
' through the XML properties. Group membership comes from UserCache, and the admin checks, role
' list and identity set are all built from that set of group IDs. Shared methods fetch users
' through named queries on the current session, and deletion and renaming go through stored
' procedures.
Option Explicit On

Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports Sydatra.Logging
Imports LorroZa.Core.Personalization
Imports LorroZa.Services.Security

Namespace Security

    ''' <summary>
    '''   Represents a subject that can log in to the system.
    ''' </summary>
    <Auditable("AuditIdentity")>
    Public Class User
        Inherits Identity


        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of User)


        ''' <summary>
        ''' Both constructors start a user as approved and verified, so a new user counts as active
        ''' unless it is later disabled or locked.
        ''' </summary>
        Protected Sub New()
            Me.IsApproved = True
            Me.IsVerified = True
        End Sub

        Public Sub New(name As String, Optional desc As String = Nothing)
            MyBase.New(IdentityType.User, name, desc)
            Me.IsApproved = True
            Me.IsVerified = True
        End Sub


#Region " Identity "

        <Auditable()>
        Public Overrides ReadOnly Property IdentityClass As String
            Get
                Return "User"
            End Get
        End Property

        ''' <summary>
        ''' FullName is Nothing unless both first and last name are non-blank. For example,
        ''' FirstName "Ana" with no LastName shows the login Name instead.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return If(FullName, [Name])
            End Get
        End Property

#End Region

#Region " Properties "

        <Auditable()>
        Public Overridable Property Email As String
            Get
                ' The getter and setter both pass the value through TrimOrNull; the other profile
                ' fields below follow the same pattern.
                Return _email.TrimOrNull()
            End Get
            Set(value As String)
                _email = value.TrimOrNull()
            End Set
        End Property
        Private _email As String

        <Auditable()>
        Public Overridable Property FirstName As String
            Get
                Return _firstName.TrimOrNull()
            End Get
            Set(value As String)
                _firstName = value.TrimOrNull()
            End Set
        End Property
        Private _firstName As String

        <Auditable()>
        Public Overridable Property LastName As String
            Get
                Return _lastName.TrimOrNull()
            End Get
            Set(value As String)
                _lastName = value.TrimOrNull()
            End Set
        End Property
        Private _lastName As String

        <Auditable()>
        Public Overridable Property Title As String
            Get
                Return _title.TrimOrNull()
            End Get
            Set(value As String)
                _title = value.TrimOrNull()
            End Set
        End Property
        Private _title As String

        <Auditable()>
        Public Overridable Property Department As String
            Get
                Return _department.TrimOrNull()
            End Get
            Set(value As String)
                _department = value.TrimOrNull()
            End Set
        End Property
        Private _department As String

        <IgnoreUpdates()>
        Public Overridable Property Data As String


        ''' <summary>
        ''' All four conditions must hold, so any one flag (disabled, locked, not approved or not
        ''' verified) makes the user inactive.
        ''' </summary>
        Public Overridable ReadOnly Property IsActive As Boolean
            Get
                Return ((Not Me.IsDisabled) AndAlso (Not Me.IsLocked) AndAlso
                        Me.IsApproved AndAlso Me.IsVerified)
            End Get
        End Property

        Public Overridable ReadOnly Property IsCurrent As Boolean
            Get
                ' Matches the ambient login name from CurrentUser against this user's Name,
                ' ignoring case.
                Return String.Equals(Me.Name, CurrentUser.GetName(), StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        <Auditable()>
        Public Overridable Property IsDisabled As Boolean

        <Auditable()>
        Public Overridable Property IsLocked As Boolean

        <Auditable()>
        Public Overridable Property IsApproved As Boolean

        <Auditable()>
        Public Overridable Property IsVerified As Boolean

        <Auditable()>
        Public Overridable Property IsPasswordChangeRequired As Boolean

        <Auditable()>
        Public Overridable Property LastLogin As DateTime?

        <Auditable()>
        Public Overridable Property LicenseType As UserLicenseType

#End Region

#Region " Properties "

        ''' <summary>
        ''' Created on first read, so this getter never returns Nothing and PreferencesXML always
        ''' has an object to serialize. The protected setter is used by PreferencesXML to replace
        ''' the object.
        ''' </summary>
        Public Overridable Property Preferences As UserPreferences
            Get
                If _prefs Is Nothing Then _prefs = New UserPreferences()
                Return _prefs
            End Get
            Protected Set(value As UserPreferences)
                _prefs = value
            End Set
        End Property
        Private _prefs As UserPreferences

        ''' <summary>
        ''' Created lazily like Preferences, so LoginFailed and PropertiesXML can use it without a
        ''' null check.
        ''' </summary>
        Public Overridable Property Properties As UserProperties
            Get
                If _props Is Nothing Then _props = New UserProperties()
                Return _props
            End Get
            Protected Set(value As UserProperties)
                _props = value
            End Set
        End Property
        Private _props As UserProperties

#End Region

#Region " XML "

        ''' <summary>
        ''' Derived on each read from FirstName and LastName. Assigning to it has no effect on the
        ''' stored names.
        ''' </summary>
        <Auditable()>
        Protected Overridable Property FullName As String
            Get
                If String.IsNullOrWhiteSpace(Me.FirstName) OrElse String.IsNullOrWhiteSpace(Me.LastName) Then Return Nothing
                Return Me.FirstName & " " & Me.LastName
            End Get
            Set(value As String)
                ' Audit only?
            End Set
        End Property

        ''' <summary>
        ''' Preferences are saved through this string: the getter serializes the current object and
        ''' the setter rebuilds it from XML.
        ''' </summary>
        <IgnoreUpdates()>
        Protected Overridable Property PreferencesXML As String
            Get
                Return UserPreferences.ToXML(Preferences)
            End Get
            Set(value As String)
                Preferences = UserPreferences.FromXML(value)
            End Set
        End Property

        <IgnoreUpdates()>
        Protected Overridable Property PropertiesXML As String
            Get
                Return UserProperties.ToXML(Properties)
            End Get
            Set(value As String)
                Properties = UserProperties.FromXML(value)
            End Set
        End Property

#End Region

#Region " Public Methods "


        ''' <summary>
        ''' User data is purged by name before the base delete runs. If the stored procedure fails,
        ''' the base delete is never reached.
        ''' </summary>
        Public Overrides Sub Delete()
            PurgeData()
            MyBase.Delete()
        End Sub

        Public Overrides Function GetGroupIDs() As HashSet(Of Int32)
            Return UserCache.GetGroupIDs(MyBase.Id)
        End Function

        ''' <summary>
        ''' Adds the user's own ID to the group IDs from GetGroupIDs. Because the result is a
        ''' HashSet, the ID appears only once even if it is already there.
        ''' </summary>
        Public Overridable Function GetIdentityIDs() As ISet(Of Int32)
            Dim ids = Me.GetGroupIDs()
            ids.Add(MyBase.Id)
            Return ids
        End Function

        ''' <summary>
        ''' Each role is added only for direct membership in that group. A member of the system
        ''' administrators group alone gets only "System Administrators", even though IsAdmin
        ''' returns True for that user.
        ''' </summary>
        Public Overridable Function GetRoles() As List(Of String)
            Dim roles = New List(Of String)

            Dim gids = Me.GetGroupIDs()

            If gids.Contains(Group.GetAdministratorsID()) Then roles.Add("Administrators")
            If gids.Contains(Group.GetSystemAdministratorsID()) Then roles.Add("System Administrators")

            Return roles
        End Function

        ''' <summary>
        ''' Only a query result of exactly 1 counts as having references; any other value returns
        ''' False.
        ''' </summary>
        Public Overridable Function HasReferences() As Boolean
            Return (GetQuery("User.HasReferences") _
                .SetInt32("id", MyBase.Id) _
                .Result(Of Int32)() = 1)
        End Function

        ''' <summary>
        ''' A caller can pass a group ID set it already holds to avoid another UserCache lookup.
        ''' That same set is then handed to IsSysAdmin, so at most one lookup happens per call.
        ''' </summary>
        Public Overridable Function IsAdmin(Optional ids As ISet(Of Int32) = Nothing) As Boolean
            ' Check if member of system administrators or adminstrators groups.
            If ids Is Nothing Then ids = Me.GetGroupIDs()
            If ids.Contains(Group.GetAdministratorsID()) Then Return True
            Return IsSysAdmin(ids) ' Sys Admins are still admins
        End Function

        ''' <summary>
        ''' Administrators hold every permission (see ACL.GetPermissions).
        ''' </summary>
        Public Overridable ReadOnly Property HasFullControl As Boolean
            Get
                Return IsAdmin()
            End Get
        End Property

        Public Overridable Function IsSysAdmin(Optional ids As ISet(Of Int32) = Nothing) As Boolean
            ' Check if member of system administrators group.
            If ids Is Nothing Then ids = Me.GetGroupIDs()
            If ids.Contains(Group.GetSystemAdministratorsID()) Then Return True
            Return False
        End Function

        Public Overridable Sub LoginFailed()

            ' The user is locked only when UserProperties.LoginFailed reports True and the account
            ' is not already locked. The second check keeps later failures from logging the
            ' warning again.
            If (Me.Properties.LoginFailed() AndAlso (Not Me.IsLocked)) Then
                Me.IsLocked = True
                Log.WarnFormat("User '{0}' is now locked ({1} failed logins).", [Name], Me.Properties.FailedLoginCount)
            End If

        End Sub

#End Region

#Region " Load by ID "

        Public Shared Function Load(id As Int32) As User
            Return CurrentSession.Load(Of User)(id)
        End Function

        Public Shared Function ListIDs() As IEnumerable(Of Int32)
            Return GetQuery("User.ListIDs") _
                .List(Of Int32)()
        End Function

#End Region

#Region " Load by Name "

        Public Shared Function ExistsByEmail(email As String) As Boolean
            Return GetQuery("User.ExistsByEmail") _
                .SetString("email", email) _
                .Exists()
        End Function

        ''' <summary>
        ''' SetMaxResults(1) limits the list to at most one ID, so an empty list means no match.
        ''' </summary>
        Public Shared Function Find(name As String) As IList(Of Int32)
            Return GetQuery("User.Find") _
                .SetString("name", name) _
                .SetMaxResults(1) _
                .List(Of Int32)()
        End Function

        Public Shared Function LoadByName(name As String) As User
            Return GetQuery("User.LoadByName") _
                .SetString("name", name) _
                .Result(Of User)()
        End Function

#End Region

#Region " Load by Email "

        Public Shared Function LoadByEmail(email As String) As User
            Return GetQuery("User.LoadByEmail") _
                .SetString("email", email) _
                .Result(Of User)()
        End Function

#End Region

#Region " Load by Code "

        Public Shared Function LoadByApprovalCode(code As String) As User
            Return GetQuery("User.LoadByApprovalCode") _
                .SetString("code", code) _
                .Result(Of User)()
        End Function

        Public Shared Function LoadByPasswordResetCode(code As String) As User
            Return GetQuery("User.LoadByPasswordResetCode") _
                .SetString("code", code) _
                .Result(Of User)()
        End Function

        Public Shared Function LoadByVerificationCode(code As String) As User
            Return GetQuery("User.LoadByVerificationCode") _
                .SetString("code", code) _
                .Result(Of User)()
        End Function

#End Region

#Region " Load Multiple "

        Public Shared Function GetAdmins() As IList(Of User)
            Dim res = GetQuery("User.GetAdmins") _
                .List(Of User)()
            Return res
        End Function


        '' <summary>
        '' Get current user.
        '' </summary>
        '' <returns>User [TX].</returns>
        Public Shared Function GetCurrentUser() As User
            ' Loads by the ambient login name, so the result is Nothing when no user row has that
            ' name.
            Return LoadByName(CurrentUser.GetName)
        End Function

        ''' <summary>
        ''' Binds the caller's hour count to the "hrs" parameter; which users count as expired is
        ''' decided entirely by the named query.
        ''' </summary>
        Public Shared Function GetExpiredUserIds(hrs As Integer) As IList(Of Int32)
            Return GetQuery("User.GetExpiredUserIds") _
                .SetInt32("hrs", hrs) _
                .List(Of Int32)()
        End Function

        ''' <summary>
        ''' The license type is bound to the query as an integer, and the matching rows are counted.
        ''' </summary>
        Public Shared Function GetLicensedUserCount(type As UserLicenseType) As Long
            Return GetQuery("User.GetLicensedUserCount") _
                .SetInt32("type", type) _
                .Count()
        End Function

        ''' <summary>
        ''' SetParameterList binds the whole ID collection to the single "ids" parameter.
        ''' </summary>
        Public Shared Function GetUsers(ids As IEnumerable(Of Int32)) As IList(Of User)
            Return GetQuery("User.GetUsers") _
                .SetParameterList("ids", ids) _
                .List(Of User)()
        End Function

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Runs the RenameIdentity stored procedure with both names bound as parameters. No loaded
        ''' User object is touched here.
        ''' </summary>
        Public Shared Sub Rename(oldName As String, newName As String)
            CurrentSession.CreateSQLQuery("EXEC [dbo].[RenameIdentity] @oldName=:oldName, @newName=:newName", False) _
                .SetString("oldName", oldName) _
                .SetString("newName", newName) _
                .Execute()
        End Sub

        ''' <summary>
        ''' Runs the PurgeUserData stored procedure keyed by the user's Name rather than its ID.
        ''' Delete calls this first, before the base delete.
        ''' </summary>
        Private Sub PurgeData()
            CurrentSession.CreateSQLQuery("EXEC [dbo].[PurgeUserData] @userName=:userName", False) _
                .SetString("userName", MyBase.Name) _
                .Execute()
        End Sub

#End Region

    End Class

End Namespace
