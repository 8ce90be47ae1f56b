' Base class for directory sync tasks, holding the per-task state shared by group and user sync.
' InitSettings must run first: it registers every configured domain by name and base DN, connects
' to each enabled domain to record its SID, and puts domains failing with a connection or login
' error into Skip. Subclasses then use GetSettings, GetBaseEntry, FormatFilter and SyncUser during
' the run. OnTaskComplete clears the lookups and disposes the cached base entries. IsAbortFailure
' decides which exceptions stop work on a whole domain rather than on a single object.
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports Sydatra.Core.Security
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks

Imports LorroZa.Services.Security
Imports LorroZa.Core.Security

Namespace Services.Security
Friend MustInherit Class SyncTask
    Inherits ServiceTask

    Protected Const OBJECT_CLASS As String = "objectClass"
    Protected Const OBJECT_SID As String = "objectSid"

    ''' <summary>
    ''' Every subclass reports this base type as its task type.
    ''' </summary>
    Protected Overrides ReadOnly Property TaskType As Type
        Get
            Return GetType(SyncTask)
        End Get
    End Property

    ''' <summary>
    ''' Domain names to pass over for the rest of the task, compared case-insensitively. It is
    ''' filled by InitSettings and by subclasses on abort failures, and it is not cleared at
    ''' completion.
    ''' </summary>
    Protected ReadOnly Skip As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Settings keyed by base DN, domain name and domain SID string. All three are filled by
    ''' InitSettings, and DomainNames is also filled lazily by GetSettings(Identity).
    ''' </summary>
    Private ReadOnly BaseDNs As New Dictionary(Of String, SyncSettings)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly DomainNames As New Dictionary(Of String, SyncSettings)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly DomainSIDs As New Dictionary(Of String, SyncSettings)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' One base entry per domain name, bound on first use and disposed in OnTaskComplete.
    ''' </summary>
    Private ReadOnly EntryCache As New Dictionary(Of String, DirectoryEntry)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Sync an individual user. Assumes incoming settings are enabled and not skipped.
    ''' Sets LastSync date on user record.
    ''' </summary>
    ''' <returns>
    ''' true if successful or not possible; false if we should abort.
    ''' </returns>
    Protected Function SyncUser(user As User, settings As SyncSettings) As Boolean
        If user.IsBuiltIn Then
            AddWarn("Built-in user will not be synced: {0}", user.Name)
            Return True
        End If

        SetAction("Synchronizing user: {0} ...", user.Name)

        ' The department before sync, compared afterwards to decide whether the department login
        ' cache must be cleared.
        Dim dept = user.Department

        Try
            Using entry = GetBaseEntry(settings)
                Using searcher = New DirectorySearcher(entry)
                    searcher.Filter = FormatFilter("user", settings.UserFilter, user.GetAccountName())

                    If Log.IsDebugEnabled Then
                        Log.DebugFormat("filter = [{0}]", searcher.Filter)
                    End If

                    ' The email attribute is always requested; the other attributes are requested
                    ' only when their setting names one.
                    searcher.PropertiesToLoad.Add(settings.UserEmail)

                    If Not String.IsNullOrWhiteSpace(settings.UserDescription) Then searcher.PropertiesToLoad.Add(settings.UserDescription)
                    If Not String.IsNullOrWhiteSpace(settings.UserFirstName) Then searcher.PropertiesToLoad.Add(settings.UserFirstName)
                    If Not String.IsNullOrWhiteSpace(settings.UserLastName) Then searcher.PropertiesToLoad.Add(settings.UserLastName)
                    If Not String.IsNullOrWhiteSpace(settings.UserTitle) Then searcher.PropertiesToLoad.Add(settings.UserTitle)
                    If Not String.IsNullOrWhiteSpace(settings.UserDepartment) Then searcher.PropertiesToLoad.Add(settings.UserDepartment)

                    Dim result = searcher.FindOne()
                    If result Is Nothing Then
                        AddWarn("User not found in domain: {0}", user.Name)
                        Return True
                    End If

                    Dim props = result.Properties

                    ' Each attribute copies only its first value, and an attribute absent from the
                    ' result leaves the user's field unchanged.
                    If props.Contains(settings.UserEmail) Then user.Email = props(settings.UserEmail)(0).ToString()

                    If Not String.IsNullOrWhiteSpace(settings.UserDescription) AndAlso props.Contains(settings.UserDescription) Then user.Description = props(settings.UserDescription)(0).ToString()
                    If Not String.IsNullOrWhiteSpace(settings.UserFirstName) AndAlso props.Contains(settings.UserFirstName) Then user.FirstName = props(settings.UserFirstName)(0).ToString()
                    If Not String.IsNullOrWhiteSpace(settings.UserLastName) AndAlso props.Contains(settings.UserLastName) Then user.LastName = props(settings.UserLastName)(0).ToString()
                    If Not String.IsNullOrWhiteSpace(settings.UserTitle) AndAlso props.Contains(settings.UserTitle) Then user.Title = props(settings.UserTitle)(0).ToString()
                    If Not String.IsNullOrWhiteSpace(settings.UserDepartment) AndAlso props.Contains(settings.UserDepartment) Then user.Department = props(settings.UserDepartment)(0).ToString()
                End Using
            End Using

            ' update sync date:

            user.LastSync = DateTime.Now

        Catch ex As Exception
            ' Abort failures return False without setting LastSync; other errors are logged, and
            ' the user counts as done.
            If IsAbortFailure(ex, settings) Then Return False

            Dim msg = String.Format("Failed to sync user: {0}", user.Name)
            Log.Warn(msg, ex)
            AddWarn(ex.Message)
            AddWarn(msg)
        End Try

        ' The comparison ignores case. The early Return for a user not found skips this check, and
        ' no field has changed on that path.
        If Not String.Equals(user.Department, dept, StringComparison.OrdinalIgnoreCase) Then UserQueriesCache.Instance.ClearLoginsByDeparatment()

        Return True
    End Function

    ''' <summary>
    ''' Replaces every [name] in the configured filter with the escaped name and ANDs the result
    ''' with objectCategory, so the filter is written without outer parentheses. Example: type user,
    ''' filter 'cn=[name]', name 'a*b' gives '(&amp;(objectCategory=user)(cn=a\2ab))'.
    ''' </summary>
    Protected Function FormatFilter(type As String, filter As String, name As String) As String
        filter = filter.Replace("[name]", EscapeFilterValue(name))

        Return String.Format("(&(objectCategory={0})({1}))", type, filter)
    End Function

    Private Shared Function EscapeFilterValue(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value

        ' Backslash is replaced first so the backslashes added by the later replacements are not
        ' escaped again.
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' The first call per domain forces a bind by loading objectClass, so an unreachable domain or
    ''' bad login throws here. A failed entry is disposed and not cached, so the next call tries
    ''' again. The returned entry comes from another settings.GetBaseEntry call, and callers dispose
    ''' it with Using, while the cached one lives until OnTaskComplete.
    ''' </summary>
    Protected Function GetBaseEntry(settings As SyncSettings) As DirectoryEntry
        If Not EntryCache.ContainsKey(settings.DomainName) Then
            SetInfo("Connecting to {0} ...", settings.DomainName)

            Dim entry = settings.GetBaseEntry()
            Try
                entry.RefreshCache({OBJECT_CLASS})
            Catch
                entry.Dispose()
                Throw
            End Try

            EntryCache(settings.DomainName) = entry

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Created Base Entry: [{0}]", entry.Path)
            End If
        End If

        Return settings.GetBaseEntry
    End Function

    ''' <summary>
    ''' Returns the objectSid in its string form, or Nothing when absent; this string is the key
    ''' InitSettings uses for DomainSIDs.
    ''' </summary>
    Protected Shared Function GetObjectSID(entry As DirectoryEntry) As String
        entry.RefreshCache({OBJECT_SID})

        If Not entry.Properties.Contains(OBJECT_SID) Then Return Nothing

        Dim objSID = CType(entry.Properties(OBJECT_SID).Value, Byte())

        Return New SecurityIdentifier(objSID, 0).ToString
    End Function

    ''' <summary>
    ''' Refreshes just this attribute before reading it; returns Nothing when it is absent and the
    ''' value at index as a string otherwise.
    ''' </summary>
    Protected Shared Function GetProperty(entry As DirectoryEntry, name As String, Optional index As Integer = 0) As String
        entry.RefreshCache(New String() {name})

        If Not entry.Properties.Contains(name) Then Return Nothing

        Return entry.Properties(name)(index).ToString
    End Function

    ''' <summary>
    ''' Exact, case-insensitive match on a registered base DN. It never loads settings, so only
    ''' domains listed during InitSettings are found.
    ''' </summary>
    Protected Function GetSettings(dn As String) As SyncSettings
        Dim settings As SyncSettings = Nothing
        If Not BaseDNs.TryGetValue(dn, settings) Then Return Nothing

        Return settings
    End Function

    ''' <summary>
    ''' Loads settings by the identity's domain name on first request and caches the result,
    ''' including Nothing, so an unconfigured domain is looked up only once per task.
    ''' </summary>
    Protected Function GetSettings(ident As Identity) As SyncSettings
        Dim domName = ident.GetDomainName()
        If String.IsNullOrWhiteSpace(domName) Then Return Nothing

        Dim settings As SyncSettings = Nothing
        If Not DomainNames.TryGetValue(domName, settings) Then
            settings = SyncSettings.Load(domName)
            DomainNames(domName) = settings
        End If

        Return settings
    End Function

    ''' <summary>
    ''' Matches a domain SID string recorded by InitSettings; a domain whose SID could not be read
    ''' is never found.
    ''' </summary>
    Protected Function GetSettings(sid As SecurityIdentifier) As SyncSettings
        Dim settings As SyncSettings = Nothing
        If Not DomainSIDs.TryGetValue(sid.ToString(), settings) Then Return Nothing

        Return settings
    End Function

    ''' <summary>
    ''' Initializes collections of domain settings.
    ''' Most steps are handled elsewhere, but if the domain is down and we want to abort
    ''' we want to detect it up front.
    ''' </summary>
    Protected Sub InitSettings()
        ' A later entry with the same domain name or base DN replaces the earlier one in the maps.
        For Each sync In SyncSettings.List()
            ' register by domain name:

            DomainNames(sync.DomainName) = sync

            ' register by base dn (if available):

            If Not String.IsNullOrWhiteSpace(sync.BaseDN) Then
                If Log.IsDebugEnabled Then
                    Log.DebugFormat("Registered BaseDN: {0}", sync.BaseDN)
                End If
                BaseDNs(sync.BaseDN) = sync
            End If

            ' detect domain availability:

            If sync.IsEnabled Then
                ' Connecting here caches the entry, so later GetBaseEntry calls for this domain
                ' skip the connection check.
                Try
                    Using entry = GetBaseEntry(sync)
                        Dim sid = GetObjectSID(entry)
                        If sid IsNot Nothing Then
                            DomainSIDs(sid) = sync
                        End If
                    End Using
                Catch ex As Exception
                    ' Connection or login failures mark the domain as skipped. Any other error
                    ' propagates and ends InitSettings, leaving the remaining settings
                    ' unregistered.
                    If IsAbortFailure(ex, sync) Then
                        Skip.Add(sync.DomainName)
                    Else
                        Throw
                    End If
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only a COMException with one of three error codes returns True; each code logs its own
    ''' message and adds a task warning naming the skipped domain. Everything else, including other
    ''' COM errors, returns False and is treated by callers as a failure of a single object.
    ''' </summary>
    Protected Function IsAbortFailure(ex As Exception, settings As SyncSettings) As Boolean
        Dim cex = TryCast(ex, COMException)

        If cex IsNot Nothing Then

            Select Case cex.ErrorCode
                Case &H8007054B
                    Log.Warn("Domain connection failed!", ex)
                    AddException(ex, settings, "Domain connection failed:")
                    Return True
                Case &H8007203A
                    Log.Warn("Host connection failed!", ex)
                    AddException(ex, settings, "Host connection failed:")
                    Return True
                Case &H8007052E
                    Log.Warn("Login failed!", ex)
                    AddException(ex, settings, "Login failed:")
                    Return True
            End Select
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads objectClass from the entry's property cache without refreshing it, so callers must
    ''' load objectClass first. Every value is compared case-insensitively.
    ''' </summary>
    Protected Shared Function IsObjectClass(obj As DirectoryEntry, className As String) As Boolean
        If obj.Properties.Contains(OBJECT_CLASS) Then
            For Each v In obj.Properties(OBJECT_CLASS)
                If v.ToString().Equals(className, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Skip is left unchanged; each cached entry is disposed before the cache is cleared.
    ''' </summary>
    Protected Overrides Sub OnTaskComplete()
        BaseDNs.Clear()
        DomainNames.Clear()
        DomainSIDs.Clear()

        For Each entry In EntryCache.Values
            entry.Dispose()

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Disposed Base Entry: [{0}]", entry.Path)
            End If
        Next

        EntryCache.Clear()
    End Sub

    ''' <summary>
    ''' Groups the exception message and the skipped domain name under one warning built from fmt
    ''' and args.
    ''' </summary>
    Private Sub AddException(ex As Exception, settings As SyncSettings, fmt As String, ByVal ParamArray args() As Object)
        Dim taskMsg = CreateWarn(String.Format(fmt, args))
        taskMsg.AddWarn(ex.Message)
        taskMsg.AddWarn("Skipping Domain: {0}", settings.DomainName)
        AddMessage(taskMsg)
    End Sub

End Class ' SyncTask
End Namespace
