Imports Sydatra.Core.Internals
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Tags

Namespace Services.Rules

    ''' <summary>
    ''' Holds the names of the rule script tags in a shared cache for one hour, for the tag checks
    ''' of the rules services. Call Invalidate after tags are added, renamed or deleted.
    ''' </summary>
    Friend NotInheritable Class RuleScriptTagCache

        Private NotInheritable Class Cache
            Inherits CacheManager

            Friend Shared ReadOnly Property Instance As New Cache

            Private Sub New()
                MyBase.New(New TimeSpan(1, 0, 0))
            End Sub

            Friend Function GetTags() As TagSet
                Return MyBase.GetObject(Of TagSet)(GetKey(), Function() New TagSet(RuleScriptTag.List().Select(Function(t) t.Name)))
            End Function

            Friend Sub Invalidate()
                SyncLock CacheLock
                    MyBase.RemoveObject(GetKey())
                End SyncLock
            End Sub

            Private Function GetKey() As String
                Return MyBase.GetKey(Of RuleScriptTagCache)()
            End Function

        End Class

        Friend Shared Function GetTags() As TagSet
            Return Cache.Instance.GetTags()
        End Function

        Friend Shared Sub Invalidate()
            Cache.Instance.Invalidate()
        End Sub

    End Class

End Namespace
