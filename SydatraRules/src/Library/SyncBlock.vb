' Runs a block of actions while holding a process-wide lock chosen by name. The lock name is
' either fixed from the name attribute at construction or taken from a sub-term evaluated on each
' run. GetLock maps the name to a shared lock object, and Execute holds that object with SyncLock
' for the whole block. Lock nodes with the same name therefore exclude each other across threads.
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' Base lock action.
    Friend NotInheritable Class SyncBlock
        Inherits ActionBase

        Private ReadOnly LockName As String
        Private ReadOnly LockTerm As Term
        ''' <summary>
        ''' The dictionary is shared by every SyncBlock instance and entries are never removed. Keys
        ''' compare case-insensitively, so "Orders" and "orders" share one lock.
        ''' </summary>
        Private Shared ReadOnly NamedLocks As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ' Private constructor for static factory.
        Private Sub New(node As TreeNode)
            MyBase.New(node)
            If node.SubTerms.Count > 0 Then
                LockTerm = node.SubTerms(0)
            Else
                LockName = node.GetName
            End If
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ctx As Context) As Control
            Dim lockObject As Object = GetLock(ctx)
            ' Returning from inside SyncLock still releases the lock, and so does an exception
            ' thrown by the block.
            SyncLock lockObject
                ' Execute the block of code with the object locked.
                Return ctx.ExecuteBlock(Node)
            End SyncLock
        End Function

        Private Function GetLock(ByVal ctx As Context) As Object
            Dim key As String = GetLockName(ctx)
            ' Dictionary is not thread-safe, so the lookup and insert run under a lock on the
            ' dictionary itself. This guarantees one lock object per name even when two threads
            ' ask for it at once.
            SyncLock NamedLocks
                Dim lockObject As Object = Nothing
                If Not NamedLocks.TryGetValue(key, lockObject) Then
                    lockObject = New Object
                    NamedLocks(key) = lockObject
                End If
                Return lockObject
            End SyncLock
        End Function

        Private Function GetLockName(ByVal ctx As Context) As String
            If LockTerm Is Nothing Then Return LockName
            Dim name As String = LockTerm.GetString(ctx)
            If String.IsNullOrWhiteSpace(name) Then
                ' A term that evaluates to blank fails with a RuleException, so no evaluated name
                ' ever locks under an empty key.
                Throw New RuleException(Node, Resources.ERR_LOCK_NAME_REQUIRED)
            End If
            Return name
        End Function

        ' Action factory.
        ' <lock name="name">...</lock>
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("lock", New String() {"sync-lock"}, 0, 1, 1, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As internals.Action
                Return New SyncBlock(node)
            End Function

        End Class

    End Class

End Namespace
