' Runs a block of child actions while holding a named lock, so blocks sharing a name do not run at
' the same time. The name is fixed on the node or computed from a term on each run. Lock objects
' are kept in a process-wide table.
Imports Sydatra.Rules.Internals

Namespace Actions

    ''' <summary>
    ''' Executes a BLOCK of Actions as a Critical-Section.
    ''' </summary>
    ''' <remarks>
    ''' Synchronization is achieved by acquiring exclusive access to a named Lock object.
    ''' </remarks>
    Friend NotInheritable Class SyncBlock
        Inherits ActionBase

        ''' <summary>
        ''' Shared across all instances and threads, with case-insensitive keys, so "Main" and
        ''' "MAIN" share one lock. Entries are added here but never removed.
        ''' </summary>
        Private Shared ReadOnly NamedLocks As Dictionary(Of String, Object) _
            = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly LockName As String

        Private ReadOnly LockTerm As Term

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New({"lock", "sync-lock"}, 0, 1, 1, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New SyncBlock(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            If node.SubTerms.Count > 0 Then
                LockTerm = node.SubTerms(0)
            Else
                LockName = node.GetName()
            End If
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim lockObj As Object = GetLock(ctx)
            ' Returning from inside SyncLock still releases the lock. An exception thrown by the
            ' block also releases it.
            SyncLock lockObj
                Return ctx.ExecuteBlock(Node)
            End SyncLock
        End Function

        Private Function GetLock(ctx As Context) As Object
            Dim key As String = GetLockName(ctx)
            ' The table itself is locked, so two threads requesting a new name cannot create two
            ' different lock objects for it.
            SyncLock NamedLocks
                Dim lockObj As Object = Nothing
                If Not NamedLocks.TryGetValue(key, lockObj) Then
                    lockObj = New Object()
                    NamedLocks(key) = lockObj
                End If
                Return lockObj
            End SyncLock
        End Function

        Private Function GetLockName(ctx As Context) As String
            If LockTerm Is Nothing Then Return LockName

            Dim name As String = LockTerm.GetString(ctx)
            ' Only the term path is checked for blank names. A fixed LockName is returned as it
            ' is.
            If String.IsNullOrWhiteSpace(name) Then Throw New RuleException(Node, My.Resources.ERR_LOCK_NAME_REQUIRED)
            Return name
        End Function

    End Class ' SyncBlock

End Namespace
