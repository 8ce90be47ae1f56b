Imports System.Threading
Imports System.Threading.Tasks
Imports NHibernate.Event

Namespace Audit
    ''' <summary>
    ''' The asynchronous members that NHibernate 5's listener interfaces add; each runs its
    ''' synchronous counterpart.
    ''' </summary>
    Partial Public NotInheritable Class AuditEngine

        ''' <summary>
        ''' Runs OnPostDelete synchronously, then returns a finished task, so the audit row is
        ''' written before this method returns. An AuditException is thrown straight to the caller,
        ''' not through the task, and the cancellation token is never consulted.
        ''' </summary>
        Private Function OnPostDeleteAsync(ev As PostDeleteEvent, cancellationToken As CancellationToken) As Task Implements IPostDeleteEventListener.OnPostDeleteAsync
            OnPostDelete(ev)
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Same pattern for inserts: the audit runs on the calling thread before the completed task
        ''' is handed back.
        ''' </summary>
        Private Function OnPostInsertAsync(ev As PostInsertEvent, cancellationToken As CancellationToken) As Task Implements IPostInsertEventListener.OnPostInsertAsync
            OnPostInsert(ev)
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' OnPostUpdate still applies its IsDirty check here, so an update that changes only
        ''' ignored properties writes no audit row.
        ''' </summary>
        Private Function OnPostUpdateAsync(ev As PostUpdateEvent, cancellationToken As CancellationToken) As Task Implements IPostUpdateEventListener.OnPostUpdateAsync
            OnPostUpdate(ev)
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' OnPreDelete always returns False, so the completed task carries False and NHibernate
        ''' lets the delete proceed.
        ''' </summary>
        Private Function OnPreDeleteAsync(ev As PreDeleteEvent, cancellationToken As CancellationToken) As Task(Of Boolean) Implements IPreDeleteEventListener.OnPreDeleteAsync
            Return Task.FromResult(OnPreDelete(ev))
        End Function

        ''' <summary>
        ''' The stamped CreatedBy and CreatedDate are already in the state array when this task
        ''' returns.
        ''' </summary>
        Private Function OnPreInsertAsync(ev As PreInsertEvent, cancellationToken As CancellationToken) As Task(Of Boolean) Implements IPreInsertEventListener.OnPreInsertAsync
            Return Task.FromResult(OnPreInsert(ev))
        End Function

        Private Function OnPreUpdateAsync(ev As PreUpdateEvent, cancellationToken As CancellationToken) As Task(Of Boolean) Implements IPreUpdateEventListener.OnPreUpdateAsync
            Return Task.FromResult(OnPreUpdate(ev))
        End Function

    End Class
End Namespace
