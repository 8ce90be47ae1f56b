' Wraps the current session's transaction for use in a Using block. Construction begins a
' transaction only if the session is open and none is active, and Dispose commits or rolls back
' only a transaction this instance began. The shared methods also serve callers that manage the
' transaction directly.
Imports System.Runtime.InteropServices
Imports Sydatra.Services
Imports log4net
Imports NHibernate
Imports DB = NHibernate
Imports SQL = System.Data

Public NotInheritable Class CoreTransaction
  Implements IDisposable

#Region " Fields "

  Private Shared ReadOnly Log As ILog = LogManager.GetLogger (GetType (CoreTransaction))

  Private _dispose As Boolean = False

#End Region


#Region " Construction "


  Public Sub New()
    _dispose = Begin()
  End Sub

#End Region


#Region " IDispose "

  Public Sub Dispose() Implements IDisposable.Dispose
    If Not _dispose Then Return

    Try
      ' GetExceptionCode is nonzero while an exception is unwinding through the Using block, so a
      ' failure inside the block rolls back instead of committing.
      If Marshal.GetExceptionCode() = 0 Then Commit() Else Rollback()
    Finally
      _dispose = False
    End Try
  End Sub

#End Region


#Region " Transaction control methods "

  Public Shared Function Begin() As Boolean
    Dim session As ISession = SessionManager.GetCurrentSession()
    If Not session.IsOpen OrElse session.Transaction.IsActive Then Return False
    session.Transaction.Begin() : Return True
  End Function


  Public Shared Sub Commit()

    Dim session = SessionManager.GetCurrentSession()

    Try

      '' Do not commit, if a transaction hasn't been opened
      If Not session.IsOpen OrElse Not session.Transaction.IsActive Then Return

      session.Transaction.Commit()

    Catch
      ' On a failed commit the session is rebound before the exception is rethrown, which is the
      ' same step Rollback takes.
      SessionManager.RebindSession()
      Throw
    End Try

  End Sub


  Public Shared Sub Rollback()
    SessionManager.RebindSession()
  End Sub


  Public Shared Function IsActive() As Boolean
    Dim session = SessionManager.GetCurrentSession()
    Return session.IsOpen AndAlso session.Transaction.IsActive
  End Function

#End Region

End Class
