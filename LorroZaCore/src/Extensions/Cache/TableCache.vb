Imports Sydatra.Core.Internals

Namespace Extensions.Cache

    ''' <summary>
    ''' The tables of the extensions, made once per extension; to be cleared when an extension's
    ''' columns change.
    ''' </summary>
    Public NotInheritable Class TableCache
        Inherits CacheManager

        Public Shared ReadOnly Property Instance As New TableCache()

        Private Sub New()
            MyBase.New(New TimeSpan(1, 0, 0))
        End Sub

        Public Function GetTable(ext As Extension) As Table
            Return GetObject(GetKey(Of TableCache)(ext.Id), Function() New Table(ext))
        End Function

        Public Sub Clear()
            SyncLock CacheLock
                For Each key As String In GetKeys(GetKey(Of TableCache)())
                    RemoveObject(key)
                Next
            End SyncLock
        End Sub

        Public Sub Clear(extID As Integer)
            RemoveObject(GetKey(Of TableCache)(extID))
        End Sub

    End Class

End Namespace
