' Exposes the current NHibernate session from SessionManager through shared helpers for queries,
' raw ADO.NET commands, persistence and flushing. Each call fetches the session afresh, so it acts
' on whatever session is bound at that moment. Delete, Persist and Update share one pattern.
' Inside an active transaction they only hand the object to the session. Otherwise they log a
' warning with the caller's stack and run the operation in a short transaction of their own.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports NHibernate
Imports log4net
Imports Sydatra.Services
Imports System.Data

Public NotInheritable Class CurrentSession

#Region " Fields "

  Private Shared ReadOnly Log As ILog = LogManager.GetLogger (GetType (CurrentSession))

#End Region


#Region " Construction "

  Private Sub New()
    '' Don't allow anyone to create an instance
  End Sub

#End Region


#Region " Statics "

  Public Shared Function CreateQuery (ByVal hql As String, Optional ByVal region As CacheRegion? = Nothing) As IQuery

    Dim query = SessionManager.GetCurrentSession().CreateQuery (hql)

    ' With a region, the query is marked cacheable, and the region name is the enum member's name
    ' taken from ToString.
    If region IsNot Nothing Then
      query.SetCacheable (True)
      query.SetCacheRegion (region.Value.ToString())
    End If

    Return query

  End Function


  Public Shared Function CreateSQLQuery (ByVal sql As String, Optional ByVal clean As Boolean = False) As ISQLQuery

    If clean Then sql = CleanSQL (sql)

    Return SessionManager.GetCurrentSession().CreateSQLQuery (sql)

  End Function


  Public Shared Function GetQuery (ByVal name As String) As IQuery
    Return SessionManager.GetCurrentSession().GetNamedQuery (name)
  End Function


  Public Shared Function QueryOver (Of T As Class)() As IQueryOver (Of T, T)
    Return SessionManager.GetCurrentSession().QueryOver (Of T) ()
  End Function


  ''' <summary>
  ''' Trims the ends and turns every run of whitespace into a single space, so "  SELECT *\n   FROM
  ''' t " becomes "SELECT * FROM t". sql must not be Nothing.
  ''' </summary>
  Public Shared Function CleanSQL (sql As String) As String

    '' Return a compact version of the SQL statement

    Return Regex.Replace (sql.Trim(), "\s+", " ")

  End Function


  Public Shared Function CreateCommand (sql As String, Optional ByVal isText As Boolean = True) As IDbCommand

    Dim session = SessionManager.GetCurrentSession()
    Dim cmd = session.Connection.CreateCommand()

    ' Enlisting ties the command to the session's transaction, so it runs in the same database
    ' transaction as the session's own work.
    session.Transaction.Enlist (cmd)

    cmd.CommandText = sql
    cmd.CommandType = If (isText, CommandType.Text, CommandType.StoredProcedure)
    cmd.CommandTimeout = SessionManager.GetCommandTimeout()

    ' The caller owns the returned command and must dispose it, as ExecuteNonQuery does.
    Return cmd

  End Function


  Public Shared Sub ExecuteNonQuery (sql As String, Optional ByVal isText As Boolean = True)
    Using cmd = CreateCommand (sql, isText)
      cmd.ExecuteNonQuery()
    End Using
  End Sub


#Region " Persistance "


  Public Shared Sub Delete (ByVal obj As Object)
    Dim session = SessionManager.GetCurrentSession()

    If session.Transaction.IsActive Then
      session.Delete (obj)
      Return
    End If

    ' IsTransactionRequired always returns False, so this throw is never reached and the call
    ' falls through to its own transaction.
    If IsTransactionRequired() Then
      Throw New TransactionException ("Delete requires an active transaction!")
    End If

    Log.Warn ("Delete called without an active transaction!")
    Log.Warn (GetStackTrace())

    ' The local transaction commits immediately. On any error it is rolled back and the original
    ' exception is rethrown.
    session.Transaction.Begin()
    Try
      session.Delete (obj)
      session.Transaction.Commit()
    Catch
      session.Transaction.Rollback()
      Throw
    End Try

  End Sub


  Public Shared Function Load (Of T) (ByVal id As Object) As T
    ' Get returns Nothing when no row has the id, rather than returning a proxy.
    Return SessionManager.GetCurrentSession().Get (Of T) (id)
  End Function


  Public Shared Function Load (ByVal type As Type, ByVal id As Object) As Object
    Return SessionManager.GetCurrentSession().Get (type, id)
  End Function


  Public Shared Sub Persist (ByVal obj As Object)
    Dim session = SessionManager.GetCurrentSession()

    If session.Transaction.IsActive Then
      session.Save (obj)
      Return
    End If

    If IsTransactionRequired() Then
      Throw New TransactionException ("Persist requires an active transaction!")
    End If

    Log.Warn ("Persist called without an active transaction!")
    Log.Warn (GetStackTrace())

    session.Transaction.Begin()
    Try
      session.Save (obj)
      session.Transaction.Commit()
    Catch
      session.Transaction.Rollback()
      Throw
    End Try

  End Sub


  Public Shared Sub Attach (ByVal obj As Object)
    ' LockMode.None reattaches a detached object to the session without a version check or a
    ' database round trip.
    SessionManager.GetCurrentSession().Lock (obj, LockMode.None)
  End Sub


  Public Shared Sub Update (ByVal obj As Object)
    Dim session = SessionManager.GetCurrentSession()

    If session.Transaction.IsActive Then
      session.Update (obj)
      Return
    End If

    If IsTransactionRequired() Then
      Throw New TransactionException ("Update requires an active transaction!")
    End If

    Log.Warn ("Update called without an active transaction!")
    Log.Warn (GetStackTrace())

    session.Transaction.Begin()
    Try
      session.Update (obj)
      session.Transaction.Commit()
    Catch
      session.Transaction.Rollback()
      Throw
    End Try

  End Sub


#End Region


#Region " Cache management "


  Public Shared Sub Flush()
    SessionManager.GetCurrentSession().Flush()
  End Sub

  Public Shared Function IsDirty() As Boolean
    Return SessionManager.GetCurrentSession().IsDirty()
  End Function

#End Region

#Region " Transaction requirement "


  Private Shared Function GetStackTrace() As String
    Dim sb = New StringBuilder()
    sb.AppendLine ("Stack Trace:")
    ' Skipping one frame leaves out GetStackTrace itself, so the trace starts at the persistence
    ' method that logged it. True asks for file and line info where symbols exist.
    sb.AppendLine (New StackTrace (1, True).ToString())
    Return sb.ToString()
  End Function


  Private Shared Function IsTransactionRequired() As Boolean
    Return False
  End Function

#End Region

#End Region

End Class
