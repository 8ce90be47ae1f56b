' Stand-in for NHibernate.Caches.SysCache (not to be had here): NHibernate's second-level and query
' cache provider. Each region lives in its own System.Runtime.Caching.MemoryCache, and every entry
' expires after the region's "expiration" property, else "cache.default_expiration", else 300 seconds.
Imports System.Runtime.Caching
Imports NHibernate.Cache

Namespace NHibernate.Caches.SysCache

    Public NotInheritable Class SysCacheProvider
        Implements ICacheProvider

        Public Function BuildCache(regionName As String, properties As IDictionary(Of String, String)) As ICache Implements ICacheProvider.BuildCache
            Return New SysCache(regionName, properties)
        End Function

        Public Function NextTimestamp() As Long Implements ICacheProvider.NextTimestamp
            Return Timestamper.Next()
        End Function

        Public Sub Start(properties As IDictionary(Of String, String)) Implements ICacheProvider.Start
        End Sub

        Public Sub [Stop]() Implements ICacheProvider.Stop
        End Sub

    End Class

    Public NotInheritable Class SysCache
        Inherits CacheBase

        Private Const DefaultExpiration As Integer = 300

        Private ReadOnly _regionName As String
        Private ReadOnly Store As MemoryCache
        Private ReadOnly Expiration As TimeSpan

        ''' <summary>
        ''' Each region here gets its own MemoryCache, whereas the public SysCache keeps its entries
        ''' in the ASP.NET HttpRuntime cache.
        ''' </summary>
        Public Sub New(regionName As String, properties As IDictionary(Of String, String))
            _regionName = If(regionName, String.Empty)
            ' MemoryCache reserves the name "default" and refuses an empty one.
            Store = New MemoryCache("nhibernate:" & _regionName)
            Expiration = TimeSpan.FromSeconds(GetExpiration(properties))
        End Sub

        Public Overrides ReadOnly Property RegionName As String
            Get
                Return _regionName
            End Get
        End Property

        Public Overrides ReadOnly Property Timeout As Integer
            Get
                ' One minute, in the units of NextTimestamp.
                Return Timestamper.OneMs * 60000
            End Get
        End Property

        Public Overrides Function [Get](key As Object) As Object
            If key Is Nothing Then Return Nothing
            ' The entry keeps the original key, as two keys may share a string form.
            Dim entry = TryCast(Store.Get(ToStoreKey(key)), Global.System.Tuple(Of Object, Object))
            If entry Is Nothing OrElse Not key.Equals(entry.Item1) Then Return Nothing
            Return entry.Item2
        End Function

        Public Overrides Sub Put(key As Object, value As Object)
            If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            Store.Set(ToStoreKey(key), Global.System.Tuple.Create(key, value), DateTimeOffset.Now.Add(Expiration))
        End Sub

        Public Overrides Sub Remove(key As Object)
            If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
            Store.Remove(ToStoreKey(key))
        End Sub

        Public Overrides Sub Clear()
            For Each storeKey In Store.Select(Function(e) e.Key).ToList()
                Store.Remove(storeKey)
            Next
        End Sub

        Public Overrides Sub Destroy()
            Clear()
            Store.Dispose()
        End Sub

        Public Overrides Function Lock(key As Object) As Object
            ' NHibernate's cache strategies keep their own lock entries; the store needs none.
            Return Nothing
        End Function

        Public Overrides Sub Unlock(key As Object, lockValue As Object)
        End Sub

        Public Overrides Function NextTimestamp() As Long
            Return Timestamper.Next()
        End Function

        Private Shared Function ToStoreKey(key As Object) As String
            Return key.GetType().FullName & "#" & key.ToString()
        End Function

        ''' <summary>
        ''' Only the expiration keys are read here. The public SysCache also takes a priority
        ''' property for its entries, which this stub ignores.
        ''' </summary>
        Private Shared Function GetExpiration(properties As IDictionary(Of String, String)) As Integer
            Dim value As String = Nothing
            Dim seconds As Integer
            If properties IsNot Nothing Then
                If (properties.TryGetValue("expiration", value) OrElse properties.TryGetValue("cache.default_expiration", value)) _
                   AndAlso Integer.TryParse(value, seconds) AndAlso seconds > 0 Then
                    Return seconds
                End If
            End If
            Return DefaultExpiration
        End Function

    End Class

End Namespace
