' Keeps the complete TagSet in a private singleton cache for up to an hour, filling it from
' Tag.GetTagSet on first use or after expiry. Invalidate drops the single entry so that the next
' GetTags reloads from the database.
Imports Sydatra.Core
Imports Sydatra.Core.Internals

Namespace Tags

    Public NotInheritable Class TagCache

        Private NotInheritable Class Cache
            Inherits CacheManager

            Friend Shared ReadOnly Property Instance As New Cache

            Private Sub New()
                ' Entries are kept for one hour.
                MyBase.New(New TimeSpan(1, 0, 0))
            End Sub

            Friend Function GetTags() As TagSet
                ' A single key derived from TagCache holds the whole set; on a miss Tag.GetTagSet
                ' supplies the value.
                Return MyBase.GetObject(Of TagSet)(GetKey(), AddressOf Tag.GetTagSet)
            End Function

            Friend Sub Invalidate()
                ' The removal takes the shared CacheLock, as the clear methods in
                ' TagReferenceCache do.
                SyncLock CacheLock
                    MyBase.RemoveObject(GetKey())
                End SyncLock
            End Sub

            Private Function GetKey() As String
                Return MyBase.GetKey(Of TagCache)()
            End Function

        End Class

        Public Shared Function GetTags() As TagSet
            Return Cache.Instance.GetTags
        End Function

        Public Shared Sub Invalidate()
            Cache.Instance.Invalidate()
        End Sub

    End Class

End Namespace
