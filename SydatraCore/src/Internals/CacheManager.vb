Imports System.Collections.Concurrent
Imports System.Runtime.Caching

Namespace Internals

    ''' <summary>
    ''' Base of the program's in-memory caches. Each cache keeps its own store; keys are made of a
    ''' type's full name and the given parts, joined by bars, so that all the keys made for one
    ''' type and leading parts share a prefix that <see cref="GetKeys"/> finds. Entries expire after
    ''' the span given to the constructor unless they are read again (sliding expiration).
    ''' </summary>
    Public MustInherit Class CacheManager

        Private ReadOnly _cache As MemoryCache
        Private ReadOnly _expiration As TimeSpan?
        Private ReadOnly _locks As New ConcurrentDictionary(Of String, Object)(StringComparer.Ordinal)

        ''' <summary>
        ''' Held while several entries are read or removed as one step.
        ''' </summary>
        Protected ReadOnly CacheLock As New Object()

        Protected Sub New()
            _cache = New MemoryCache(Me.GetType().FullName)
        End Sub

        Protected Sub New(expiration As TimeSpan)
            Me.New()
            _expiration = expiration
        End Sub

        Public Function GetKey(Of T)(ParamArray args As Object()) As String
            Return MakeKey(GetType(T), args)
        End Function

        Public Function GetKey(ParamArray args As Object()) As String
            Return MakeKey(Me.GetType(), args)
        End Function

        Private Shared Function MakeKey(type As Type, args As Object()) As String
            Dim key As New Text.StringBuilder(type.FullName)
            key.Append("|"c)
            If args IsNot Nothing Then
                For Each arg As Object In args
                    key.Append(arg).Append("|"c)
                Next
            End If
            Return key.ToString()
        End Function

        ''' <summary>
        ''' Returns the keys held that begin with any of the prefixes, or all of them where no
        ''' prefix is given. The keys are copied, so entries may be removed while they are read.
        ''' </summary>
        Protected Function GetKeys(ParamArray prefixes As String()) As IEnumerable(Of String)
            Return GetObjects(prefixes).Select(Function(kvp) kvp.Key).ToList()
        End Function

        Protected Function GetObjects(ParamArray prefixes As String()) As IEnumerable(Of KeyValuePair(Of String, Object))
            Dim all As IEnumerable(Of KeyValuePair(Of String, Object)) = _cache.ToList()
            If prefixes Is Nothing OrElse prefixes.Length = 0 Then Return all
            Return all.Where(Function(kvp) prefixes.Any(Function(p) kvp.Key.StartsWith(p, StringComparison.Ordinal))).ToList()
        End Function

        Protected Function GetLock(key As String) As Object
            Return _locks.GetOrAdd(key, Function(k) New Object())
        End Function

        Public Function GetObject(Of T)(key As String) As T
            Dim value As Object = _cache.Get(key)
            If TypeOf value Is T Then Return DirectCast(value, T)
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the entry under the key; where there is none, the factory makes it and it is
        ''' stored with the policy that policyFactory gives (else <see cref="GetPolicy"/>).
        ''' </summary>
        Public Function GetObject(Of T)(key As String, factory As Func(Of T), Optional policyFactory As Func(Of CacheItemPolicy) = Nothing) As T
            If Not IsEnabled() Then Return factory()

            Dim value As T = GetObject(Of T)(key)
            If value IsNot Nothing Then Return value

            SyncLock GetLock(key)
                value = GetObject(Of T)(key)
                If value Is Nothing Then
                    value = factory()
                    SetObject(key, value, If(policyFactory Is Nothing, Nothing, policyFactory()))
                End If
            End SyncLock
            Return value
        End Function

        ''' <summary>
        ''' Stores the value under the key; Nothing removes the entry.
        ''' </summary>
        Protected Sub SetObject(key As String, value As Object, Optional policy As CacheItemPolicy = Nothing)
            If value Is Nothing Then
                RemoveObject(key)
            ElseIf IsEnabled() Then
                _cache.Set(key, value, If(policy, GetPolicy()))
            End If
        End Sub

        Protected Sub RemoveObject(key As String)
            _cache.Remove(key)
        End Sub

        Protected Overridable Function GetPolicy() As CacheItemPolicy
            Dim policy As New CacheItemPolicy()
            If _expiration.HasValue Then policy.SlidingExpiration = _expiration.Value
            Return policy
        End Function

        Protected Overridable Function IsEnabled() As Boolean
            Return True
        End Function

    End Class

End Namespace
