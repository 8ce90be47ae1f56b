' Synchronizes application groups with their directory groups as a background task, either one
' group by ID or every group in turn. Each group is found in its domain with a filtered search.
' Its member attribute is then read in ranges to collect member DNs. Each DN is resolved to a
' lowercase DOMAIN\account name, following foreign security principals to their home domain by
' SID. Members missing from that set are removed, and new names are added, creating and syncing
' users the application does not know yet. The memberLookupFailed field carries state from name
' resolution to member removal, and the inherited Skip set carries domain failures from one group
' to the next.
Imports System.DirectoryServices
Imports System.Security.Principal
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Security
Imports LorroZa.Services.Security
Imports LorroZa.Core.Security.MaxUserValidator

Namespace Services.Security
Friend NotInheritable Class SyncGroupTask
    Inherits SyncTask

    ''' <summary>
    ''' Computed once per task in the constructor; when True, users created during member sync get
    ''' the Concurrent license type.
    ''' </summary>
    Private ReadOnly IsUnlimited As Boolean

    ''' <summary>
    ''' Set by GetUserNames when any member entry cannot be read; while it is True, SyncGroupMembers
    ''' removes no one, because the resolved name set may be incomplete.
    ''' </summary>
    Private memberLookupFailed As Boolean

    Private Sub New()
        IsUnlimited = HasUnlimitedUsers(UserLicenseType.Concurrent)
    End Sub

    ''' <summary>
    ''' Starts the task on SyncSingleGroupTask with the group ID as its state and returns a DTO
    ''' holding the new task's Id.
    ''' </summary>
    Friend Shared Function Run(groupID As Integer) As TaskDTO
        Dim [task] As New SyncGroupTask
        [task].RunTask(AddressOf [task].SyncSingleGroupTask, groupID)
        Return New TaskDTO([task].Id)
    End Function

    ''' <summary>
    ''' Same as the overload above, but runs SyncGroupsTask over all groups and passes no state.
    ''' </summary>
    Friend Shared Function Run() As TaskDTO
        Dim [task] As New SyncGroupTask
        [task].RunTask(AddressOf [task].SyncGroupsTask, Nothing)
        Return New TaskDTO([task].Id)
    End Function

    ''' <summary>
    ''' Syncs one group. Unlike the all-groups path, it reports each reason for not syncing, and it
    ''' marks the task Failed when the group is missing or SyncGroup asks to abort.
    ''' </summary>
    Private Sub SyncSingleGroupTask(state As Object)
        Dim groupID = CInt(state)

        Using New CoreSession
            Using New CoreTransaction
                Dim grp = Group.Load(groupID)
                If grp Is Nothing Then
                    AddError("Group not found.")
                    Failed = True
                    Return
                End If

                SetInfo("Synchronizing {0} ...", grp.Name)

                If String.IsNullOrWhiteSpace(grp.GetDomainName()) Then
                    AddWarn("Group is not associated with a domain.")
                    Return
                End If

                ' InitSettings must run before GetSettings and the Skip check, since it fills the
                ' domain lookups and adds unreachable domains to Skip.
                InitSettings()

                Dim settings As SyncSettings = GetSettings(grp)
                If settings Is Nothing Then
                    AddWarn("Domain not configured: {0}", grp.GetDomainName())
                    Return
                ElseIf Not settings.IsEnabled Then
                    AddWarn("Domain synchronization disabled: {0}", settings.DomainName)
                    Return
                End If

                ' A domain in Skip already had its connection or login failure reported by
                ' InitSettings, so nothing more is added here.
                If Skip.Contains(settings.DomainName) Then
                    Return ' already failed for this group...
                End If

                If Not SyncGroup(grp, settings) Then Failed = True
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Collects all group IDs in one short transaction, then syncs each group in its own
    ''' transaction. Groups without a configured, enabled and reachable domain are passed over
    ''' silently.
    ''' </summary>
    Private Sub SyncGroupsTask(state As Object)
        SetInfo("Synchronizing all groups ...")

        Using New CoreSession
            Dim grpIDs As New List(Of Integer)

            Using New CoreTransaction
                InitSettings()

                grpIDs.AddRange(Group.ListIDs())
            End Using

            ' One progress step per group, advanced at the top of each iteration whether or not
            ' that group is synced.
            AddSteps(grpIDs.Count)

            For Each grpID In grpIDs
                NextStep(1)

                Using New CoreTransaction
                    Dim grp = Group.Load(grpID)
                    If grp Is Nothing Then Continue For

                    If String.IsNullOrWhiteSpace(grp.GetDomainName()) Then Continue For

                    Dim settings = GetSettings(grp)
                    If settings Is Nothing Then
                        Continue For
                    ElseIf Not settings.IsEnabled Then
                        Continue For
                    End If

                    If Skip.Contains(settings.DomainName) Then Continue For ' already failed for this group

                    ' An abort from SyncGroup puts the group's domain in Skip, so later groups in
                    ' that domain are passed over without another connection attempt; unlike the
                    ' single-group path, Failed is not set.
                    If Not SyncGroup(grp, settings) Then
                        Skip.Add(settings.DomainName)
                    End If

                End Using

            Next
        End Using
    End Sub

    ''' <summary>
    ''' Synchronize an individual group.
    ''' Assumes incoming settings are enabled and not skipped.
    ''' Sets LastSync date on group record.
    ''' </summary>
    ''' <returns>
    ''' True if successful or not possible; False if we should abort.
    ''' </returns>
    Private Function SyncGroup(grp As Group, settings As SyncSettings) As Boolean
        If grp.IsBuiltIn Then
            AddWarn("Built-in group will not be synced: {0}", grp.Name)
            Return True
        End If

        SetInfo("Synchronizing {0} ...", grp.Name)

        Try
            Using entry = GetBaseEntry(settings)
                Using searcher = New DirectorySearcher(entry)
                    ' The group's account name replaces the [name] placeholder in the configured
                    ' group filter, escaped by FormatFilter.
                    searcher.Filter = FormatFilter("group", settings.GroupFilter, grp.GetAccountName())

                    If Log.IsDebugEnabled Then
                        Log.DebugFormat("filter = [{0}]", searcher.Filter)
                    End If

                    If Not String.IsNullOrWhiteSpace(settings.GroupDescription) Then
                        searcher.PropertiesToLoad.Add(settings.GroupDescription)
                    End If

                    Dim result = searcher.FindOne()
                    If result Is Nothing Then
                        AddWarn("Group not found: {0}", grp.Name)
                        Return True
                    End If

                    Dim props = result.Properties

                    ' update group description:

                    If Not String.IsNullOrWhiteSpace(settings.GroupDescription) AndAlso props.Contains(settings.GroupDescription) Then
                        ' Only the first value of the description attribute is kept.
                        grp.Description = props(settings.GroupDescription)(0).ToString()
                    End If

                    ' The same searcher, with its group filter, is reused to page the member
                    ' attribute. GetMemberDNs clears PropertiesToLoad, which is why the
                    ' description is read before this call. LastSync is left unchanged when member
                    ' sync aborts.
                    If Not SyncGroupMembers(grp, settings, searcher) Then Return False

                    ' update sync date:

                    grp.LastSync = DateTime.Now
                End Using
            End Using

        Catch ex As Exception
            ' Connection and login failures return False so the caller stops on this domain; any
            ' other error is logged as a warning, and the group counts as done without LastSync
            ' being set.
            If IsAbortFailure(ex, settings) Then Return False

            Dim msg = String.Format("Failed to sync group: {0}", grp.Name)
            Log.Warn(msg, ex)
            AddWarn(ex.Message)
            AddWarn(msg)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Brings membership in line with the directory, comparing 'DOMAIN\account' names from
    ''' GetUserName case-insensitively. Returns False only when syncing a newly created user hits an
    ''' abort failure.
    ''' </summary>
    Private Function SyncGroupMembers(grp As Group, grpSettings As SyncSettings, searcher As DirectorySearcher) As Boolean
        Dim memberDNs = GetMemberDNs(grp, grpSettings, searcher)
        ' Reset per group, so a failed member lookup in one group does not block removals in the
        ' next.
        memberLookupFailed = False
        Dim userNames = GetUserNames(grpSettings, memberDNs)
        Dim previousNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Using New CoreTransaction

            ' drop users no longer in group:

            For Each usr In grp.ToList()
                previousNames.Add(usr.Name)
                ' previousNames records every current member, including kept ones, so the add loop
                ' below never re-adds them.
                If Not memberLookupFailed AndAlso Not userNames.Contains(usr.Name) Then
                    grp.Members.Remove(usr)

                    UserCache.Invalidate(usr.Id)

                    SetAction("Removed user: {0}", usr.Name)
                End If
            Next
        End Using

        ' add new group members:

        If grpSettings.GroupMemberAdd Then
            ' Each name not already a member is handled in its own transaction.
            For Each username In userNames
                If Not previousNames.Contains(username) Then

                    Using New CoreTransaction
                        Dim usr = User.LoadByName(username)
                        If usr Is Nothing Then
                            ' A user unknown to the application is created from the resolved name.
                            ' Settings for that user's own domain are looked up from the domain
                            ' part of the name, and, if enabled, details are pulled from the
                            ' directory before persisting.
                            usr = New User(username, Nothing)

                            Dim settings = GetSettings(usr)
                            ' An abort failure ends the whole member sync with False; members
                            ' added in earlier iterations were handled in separate transactions.
                            If settings IsNot Nothing AndAlso settings.IsEnabled AndAlso Not SyncUser(usr, settings) Then Return False
                            ' Without GroupMemberApprove, created users start unapproved. Users
                            ' already found by LoadByName are only added to the group, not
                            ' re-synced.
                            If Not grpSettings.GroupMemberApprove Then usr.IsApproved = False
                            If IsUnlimited Then usr.LicenseType = UserLicenseType.Concurrent

                            usr.Persist()
                        End If

                        grp.Members.Add(usr)

                        UserCache.Invalidate(usr.Id)

                        SetAction("Added user: {0}", usr.Name)
                    End Using

                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the member attribute in ranges of loadCount values. A range key absent from the
    ''' result, as when the directory names the last chunk with an open end, switches to an
    ''' open-ended request from the same start. Example with 2500 members: 0-999 and 1000-1999
    ''' match, 2000-2999 misses, then 2000-* returns the last 500 and ends the loop. An empty group
    ''' misses both 0-999 and 0-*, giving an empty set.
    ''' </summary>
    Private Function GetMemberDNs(grp As Group, grpSettings As SyncSettings, searcher As DirectorySearcher) As HashSet(Of String)
        Dim dns As New HashSet(Of String)

        Dim foundEnough As Boolean = False
        Dim loadCount As Integer = 1000 ' MaxValRange default
        Dim startIndex As Integer = 0

        Dim rangeFmt As String = "{0};range={1}-{2}"
        Dim rangeVal As String

        Do
            If foundEnough Then
                rangeVal = String.Format(rangeFmt, grpSettings.GroupMember, startIndex, "*")
            Else
                rangeVal = String.Format(rangeFmt, grpSettings.GroupMember, startIndex, startIndex + loadCount - 1)
            End If

            If Log.IsDebugEnabled Then
                Log.DebugFormat("members = [{0}]", rangeVal)
            End If

            ' Clearing leaves only the current range in the request, dropping the previous range
            ' and the description attribute loaded by SyncGroup.
            searcher.PropertiesToLoad.Clear()
            searcher.PropertiesToLoad.Add(rangeVal)

            Dim result = searcher.FindOne()
            If result Is Nothing Then
                Exit Do
            End If

            If result.Properties.Contains(rangeVal) Then
                For Each memberDN In result.Properties(rangeVal)
                    dns.Add(memberDN.ToString())
                Next

                If foundEnough Then
                    Exit Do
                End If

                startIndex += loadCount
            Else
                If foundEnough Then
                    Exit Do
                End If

                foundEnough = True
            End If
        Loop

        Return dns
    End Function

    ''' <summary>
    ''' Turns member DNs into 'DOMAIN\account' names. A DN accepted by the group's settings uses
    ''' them directly; otherwise its domain must match a registered BaseDN. Unconfigured domains are
    ''' warned about, and disabled ones are skipped silently.
    ''' </summary>
    Private Function GetUserNames(grpSettings As SyncSettings, memberDNs As ISet(Of String)) As HashSet(Of String)
        Dim userNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each memberDN In memberDNs
            If Log.IsDebugEnabled Then Log.DebugFormat("member = [{0}]", memberDN)

            Dim memberSettings = grpSettings

            If Not grpSettings.IsValidMemberDN(memberDN) Then
                ' The value derived from the member DN is matched against the BaseDN keys
                ' registered by InitSettings, through the string overload of GetSettings.
                Dim domName = New DN(memberDN).ToString("DC")
                memberSettings = GetSettings(domName)
                If memberSettings Is Nothing Then
                    If Log.IsDebugEnabled Then Log.DebugFormat("Member domain not configured: {0}", domName)
                    AddWarn("User domain not configured: {0}", domName)
                    Continue For
                End If

                If Not memberSettings.IsEnabled Then Continue For
            End If

            Try
                Using userEntry As DirectoryEntry = memberSettings.GetEntry(memberDN)
                    ' Loads the class, cn and account attributes in one refresh; IsObjectClass
                    ' reads objectClass from this cache without refreshing it.
                    userEntry.RefreshCache({OBJECT_CLASS, "cn", memberSettings.UserAccount})

                    ' A foreign security principal's cn is read as a SID string. Its account
                    ' domain SID is matched against the domain SIDs recorded by InitSettings, and
                    ' the account is then bound by SID in that domain.
                    If IsObjectClass(userEntry, "foreignSecurityPrincipal") Then
                        Dim objSID = GetProperty(userEntry, "cn")
                        Dim sid As New SecurityIdentifier(objSID)

                        ' Only account SIDs carry a domain SID to map, so other SIDs are skipped.
                        If Not sid.IsAccountSid() Then Continue For

                        Dim sidSettings = GetSettings(sid.AccountDomainSid)
                        If sidSettings Is Nothing Then Continue For

                        Using member As DirectoryEntry = sidSettings.GetEntry(String.Format("<SID={0}>", sid))
                            member.RefreshCache({OBJECT_CLASS, sidSettings.UserAccount})

                            Dim username = GetUserName(member, sidSettings)
                            If username IsNot Nothing Then userNames.Add(username)
                        End Using
                    Else
                        Dim username = GetUserName(userEntry, memberSettings)
                        If username IsNot Nothing Then userNames.Add(username)
                    End If
                End Using
            Catch ex As Exception
                ' Any failure marks the lookup incomplete so SyncGroupMembers removes nobody for
                ' this group; the remaining members are still resolved.
                memberLookupFailed = True
                Dim msg = String.Format("Member cannot be accessed: {0}", memberDN)
                Log.Warn(msg, ex)
                AddWarn(ex.Message)
                AddWarn(msg)
            End Try
        Next

        Return userNames
    End Function

    ''' <summary>
    ''' Returns Nothing when the objectClass values lack 'user' or the account attribute is blank.
    ''' Example: DomainName CORP and account ' JSmith ' give 'CORP\jsmith'.
    ''' </summary>
    Private Function GetUserName(entry As DirectoryEntry, settings As SyncSettings) As String
        If Not IsObjectClass(entry, "user") Then Return Nothing

        Dim name = GetProperty(entry, settings.UserAccount)
        If String.IsNullOrWhiteSpace(name) Then Return Nothing

        name = settings.DomainName & "\" & name.Trim().ToLowerInvariant()

        If Log.IsDebugEnabled Then Log.DebugFormat("userName = [{0}]", name)

        Return name
    End Function

End Class
End Namespace
