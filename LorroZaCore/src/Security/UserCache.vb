Imports System.Collections.Generic
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports LorroZa.Services.Security

Namespace Security

    ''' <summary>
    ''' Represents a manager of the user cache.
    ''' </summary>
    Public NotInheritable Class UserCache

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Clears the user cache.
        ''' </summary>
        Friend Sub Clear()
            ' This is an instance method, but it clears the shared singleton.
            UserCache.Cache.Instance.Clear()
        End Sub

        ''' <summary>
        ''' Gets the cached group IDs for the specified user.
        ''' </summary>
        ''' <remarks>Only used internally as its important that 
        ''' the returned HashSet not be changed.</remarks>
        Friend Shared Function GetGroupIDs(ByVal userID As Integer) As HashSet(Of Integer)
            Return Cache.Instance.GetGroupIDs(userID)
        End Function

        ''' <summary>
        ''' Invalidates the cache for a user.
        ''' </summary>
        Public Shared Sub Invalidate(userID As Integer)
            Cache.Instance.Invalidate(userID)
        End Sub

        ''' <summary>
        ''' Represents the user cache.
        ''' </summary>
        Private NotInheritable Class Cache
            Inherits CacheManager

            ''' <summary>
            ''' A single cache is shared by all callers.
            ''' </summary>
            Private Shared _Instance As New Cache()

            ''' <summary>
            ''' Gets the singleton instance.
            ''' </summary>
            Friend Shared ReadOnly Property Instance As Cache
                Get
                    Return (_Instance)
                End Get
            End Property

            Private Sub New()
                ' A one-hour span is passed to the base cache.
                MyBase.New(New TimeSpan(1, 0, 0))
            End Sub

            ''' <summary>
            ''' Clears the cache.
            ''' </summary>
            Friend Sub Clear()
                ' The key built without a user ID is passed to GetKeys to collect the per-user
                ' entries, which are then removed one by one.
                Dim key As String = GetKey(Of UserCache)()
                For Each subKey In GetKeys(key)
                    RemoveObject(subKey)
                Next
            End Sub

            ''' <summary>
            ''' Gets the cached group IDs for the specified user.
            ''' </summary>
            Friend Function GetGroupIDs(ByVal userID As Integer) As HashSet(Of Integer)
                Dim key As String = GetKey(Of UserCache)(userID)
                Return (GetObject(Of HashSet(Of Integer))(key,
                    Function()
                        ' The loader only runs when no entry is cached for the key.
                        Return (LoadGroupIDs(userID))
                    End Function))
            End Function

            ''' <summary>
            ''' Invalidates the cache for a user.
            ''' </summary>
            Friend Sub Invalidate(ByVal userID As Integer)
                Dim key As String = GetKey(Of UserCache)(userID)
                ' Without this, a user's group changes are not seen until the cached entry goes
                ' away.
                RemoveObject(key)
            End Sub

            Private Function LoadGroupIDs(ByVal userID As Integer) As HashSet(Of Integer)
                Dim ids As IList(Of Integer) = CurrentSession _
                    .GetQuery("User.LoadGroupIDs") _
                    .SetInt32("id", userID) _
                    .List(Of Integer)()
                ' Duplicate IDs from the query collapse into one set entry.
                Return (New HashSet(Of Integer)(ids))
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Represents the user queries cache.
    ''' </summary>
    Public NotInheritable Class UserQueriesCache
        Inherits CacheManager

        Private Const PREFIX_ALL As String = "All"
        Private Const PREFIX_SELECTED As String = "Selected"
        Private Const PREFIX_DEPARTMENT As String = "ByDepartment"

        Private Shared _Instance As New UserQueriesCache()

        ''' <summary>
        ''' Gets the singleton instance.
        ''' </summary>
        Public Shared ReadOnly Property Instance As UserQueriesCache
            Get
                Return (_Instance)
            End Get
        End Property

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Clears the cache.
        ''' </summary>
        Public Sub Clear()
            Dim allKey = GetKey(PREFIX_ALL)
            Dim selKey = GetKey(PREFIX_SELECTED)
            Dim deptKey = GetKey(PREFIX_DEPARTMENT)

            ' Enumerating the keys and removing them happen under the same lock.
            SyncLock CacheLock
                For Each key In GetKeys(allKey, selKey, deptKey)
                    RemoveObject(key)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Clears the login data cached for department queries.
        ''' </summary>
        Public Sub ClearLoginsByDeparatment()
            SyncLock CacheLock
                For Each key In GetKeys(GetKey(PREFIX_DEPARTMENT))
                    RemoveObject(key)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Gets the cached user logins for the specified period.
        ''' </summary>
        Public Function GetLogins(ByVal start As DateTime, ByVal cutoff As DateTime, ByVal months As Integer) As UserLoginsCollection
            Dim key As String = GetKey(PREFIX_ALL, start.Year, start.Month, cutoff.Year, cutoff.Month, months)
            Return (GetObject(Of UserLoginsCollection)(key,
                Function()
                    Return (UserQueries.GetLogins(start, cutoff, months))
                End Function, Function()
                                  ' Sliding expiry of 20 minutes, so every read pushes expiry
                                  ' back.
                                  Return (GetPolicy(New TimeSpan(0, 20, 0)))
                              End Function))
        End Function

        ''' <summary>
        ''' Gets the cached user logins for the specified users and period.
        ''' </summary>
        Public Function GetLogins(ByVal start As DateTime, ByVal cutoff As DateTime, ByVal months As Integer, ByVal userIDs As List(Of Integer)) As UserLoginsCollection
            ' The IDs are joined in list order, so the same users in a different order get a
            ' separate cache entry.
            Dim idString = String.Join(",", userIDs)

            Dim key As String = GetKey(PREFIX_SELECTED, start.Year, start.Month, cutoff.Year, cutoff.Month, months, idString)

            Return (GetObject(Of UserLoginsCollection)(key,
                Function()
                    Return (UserQueries.GetLogins(start, cutoff, months, userIDs))
                End Function, Function()
                                  ' Sliding expiry of 10 minutes for per-user selections.
                                  Return (GetPolicy(New TimeSpan(0, 10, 0)))
                              End Function))
        End Function


        ''' <summary>
        ''' Gets the cached user logins for the specified period.
        ''' </summary>
        Public Function GetLoginsByDepartment(ByVal start As DateTime, ByVal cutoff As DateTime) As UserLoginsCollection
            Dim key As String = GetKey(PREFIX_DEPARTMENT, start.Year, start.Month, cutoff.Year, cutoff.Month)
            Return (GetObject(Of UserLoginsCollection)(key,
                Function()
                    Return (UserQueries.GetLoginsByDepartment(start, cutoff))
                End Function, Function()
                                  ' Sliding expiry of 30 minutes for department results.
                                  Return (GetPolicy(New TimeSpan(0, 30, 0)))
                              End Function))
        End Function

        ''' <summary>
        ''' Gets the generated key.
        ''' </summary>
        Private Overloads Function GetKey(ParamArray args As Object()) As String
            ' Keys are built under UserQueries, not this class.
            Return (MyBase.GetKey(Of UserQueries)(args))
        End Function

        ''' <summary>
        ''' Gets a policy with the sliding <paramref name="expiration"/>.
        ''' </summary>
        Private Overloads Function GetPolicy(ByVal expiration As TimeSpan) As Global.System.Runtime.Caching.CacheItemPolicy
            ' Starts from the base policy and changes only the sliding expiry.
            Dim policy = GetPolicy()
            policy.SlidingExpiration = expiration
            Return policy
        End Function
    End Class
End Namespace
