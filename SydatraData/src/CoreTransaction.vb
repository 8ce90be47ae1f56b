' Scopes an NHibernate transaction on the current session. Construction begins a transaction only
' when the session is open and has none active. Dispose then commits, or rolls back if an
' exception is unwinding. The shared Begin, Commit, Rollback and IsActive act on whatever session
' SessionManager reports as current, so they also work outside the using pattern. Commit and
' Rollback rebind the session after a failure before rethrowing.
Imports NHibernate
Imports System.Runtime.InteropServices

Public NotInheritable Class CoreTransaction
    Implements System.IDisposable

#Region " Fields "

    ''' <summary>
    ''' True only when this instance began the transaction. An instance created while a transaction
    ''' is already active gets False and leaves commit or rollback to whoever began it.
    ''' </summary>
    Private DisposeTransaction As Boolean

#End Region

    ''' <summary>
    ''' Mono can't tell whether an exception is unwinding (it has no Marshal.GetExceptionCode): there
    ''' the work commits, keeping the statements that succeeded, as SQL Server itself does.
    ''' </summary>
    Private Shared Function GetExceptionCode() As Integer
        Try
            Return Marshal.GetExceptionCode()
        Catch ex As Exception When TypeOf ex Is NotImplementedException OrElse TypeOf ex Is PlatformNotSupportedException
            Return 0
        End Try
    End Function

#Region " Constructors "

    Public Sub New()
        Me.DisposeTransaction = Begin()
    End Sub

#End Region

#Region " IDisposable Implementation "

    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.DisposeTransaction Then
            Try
                ' A zero code commits, and this includes platforms where GetExceptionCode is
                ' unsupported. Any other code rolls back.
                If GetExceptionCode() = 0 Then
                    Commit()
                Else
                    Rollback()
                End If
            Finally
                ' Cleared in Finally, so a failed commit or rollback is not attempted again by a
                ' second Dispose.
                Me.DisposeTransaction = False
            End Try
        End If
    End Sub

#End Region

#Region " Shared Methods "

    Public Shared Function Begin() As Boolean
        Dim s As ISession = SessionManager.GetCurrentSession
        ' Begins nothing when the session is closed or a transaction is already active. The False
        ' result tells the caller that it does not own the transaction.
        If s.IsOpen AndAlso Not s.Transaction.IsActive Then
            s.Transaction.Begin()
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Sub Commit()
        If Not SessionManager.HasCurrentSession() Then Exit Sub

        Dim s As ISession = SessionManager.GetCurrentSession
        Try
            If s.IsOpen AndAlso s.Transaction.IsActive Then
                s.Transaction.Commit()
            End If
        Catch
            ' A failed commit rebinds the session through SessionManager, then rethrows the
            ' original exception.
            SessionManager.RebindSession()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' With rebind True, the default, no explicit rollback is issued; the current session is
    ''' rebound instead. Only rebind False rolls back the active transaction in place, and it
    ''' rebinds if that rollback throws.
    ''' </summary>
    Public Shared Sub Rollback(Optional ByVal rebind As Boolean = True)
        If rebind Then
            SessionManager.RebindSession()
        Else
            If Not SessionManager.HasCurrentSession() Then Exit Sub

            Dim s As ISession = SessionManager.GetCurrentSession
            Try
                If s.IsOpen AndAlso s.Transaction.IsActive Then
                    s.Transaction.Rollback()
                End If
            Catch ex As Exception
                SessionManager.RebindSession()
                Throw
            End Try
        End If
    End Sub

    Public Shared Function IsActive() As Boolean
        If Not SessionManager.HasCurrentSession() Then
            Return False
        End If

        Dim s As ISession = SessionManager.GetCurrentSession
        Return s.IsOpen AndAlso s.Transaction.IsActive
    End Function

#End Region

End Class
