' Static facade over the session that SessionManager reports as current. It builds HQL, SQL,
' named, LINQ and QueryOver queries and raw ADO.NET commands, and it wraps the session's Delete,
' Get, Save, Update, Lock, Evict and Flush. Delete, Load, Persist and Update still run without an
' active transaction, but they first log a warning and the caller's stack trace through LogWarn.
' Every call fetches the current session anew, so one must already be bound.
Imports Sydatra.Logging
Imports NHibernate
Imports NHibernate.Linq
Imports System.Text
Imports System.Text.RegularExpressions

Imports System.Data
Imports System.Data.SqlClient

Public NotInheritable Class CurrentSession

#Region " Private Fields "

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of CurrentSession)()

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

#End Region

#Region " Shared Methods "

#Region " Query Methods "

    ''' <summary>
    ''' Passing a region makes the query cacheable in the cache region named by the enum value's
    ''' text. Nothing leaves caching off.
    ''' </summary>
    Public Shared Function CreateQuery(ByVal hql As String, Optional ByVal region As CacheRegion? = Nothing) As IQuery
        Dim q As IQuery = SessionManager.GetCurrentSession.CreateQuery(hql)
        If region.HasValue Then
            q.SetCacheable(True)
            q.SetCacheRegion(region.Value.ToString)
        End If
        Return q
    End Function

    ''' <summary>
    ''' When clean is set, CleanSQL collapses the whitespace in the SQL before it goes to the
    ''' session.
    ''' </summary>
    Public Shared Function CreateSQLQuery(ByVal sql As String, Optional ByVal clean As Boolean = False) As ISQLQuery
        If clean Then sql = CurrentSession.CleanSQL(sql)
        Return SessionManager.GetCurrentSession.CreateSQLQuery(sql)
    End Function

    Public Shared Function GetQuery(ByVal name As String) As IQuery
        Return SessionManager.GetCurrentSession.GetNamedQuery(name)
    End Function

    Public Shared Function Query(Of T As Class)() As System.Linq.IQueryable(Of T)
        Return SessionManager.GetCurrentSession.Query(Of T)
    End Function

    Public Shared Function QueryOver(Of T As Class)() As IQueryOver(Of T, T)
        Return SessionManager.GetCurrentSession.QueryOver(Of T)()
    End Function

#End Region

#Region " ISession Methods "

    ''' <summary>
    ''' Trims the text, then turns each run of whitespace, newlines included, into one space. A
    ''' query written over several indented lines becomes a single line with single spaces.
    ''' </summary>
    Public Shared Function CleanSQL(ByVal sql As String) As String
        Return Regex.Replace(sql.Trim, "\s+", " ")
    End Function

    ''' <summary>
    ''' Uses the session's own connection and enlists the command in the session's transaction, so
    ''' it runs inside whatever transaction is current. When isText is False, sql is treated as a
    ''' stored procedure name.
    ''' </summary>
    Public Shared Function CreateCommand(ByVal sql As String, Optional ByVal isText As Boolean = True) As System.Data.IDbCommand
        Dim s = SessionManager.GetCurrentSession
        Dim cmd = s.Connection.CreateCommand
        cmd.CommandText = sql
        cmd.CommandType = If(isText, CommandType.Text, CommandType.StoredProcedure)
        cmd.CommandTimeout = SessionManager.GetCommandTimeout
        s.Transaction.Enlist(cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' SQL Server variant: the cast to SqlCommand throws InvalidCastException for other providers.
    ''' The command is always text, and the parameters are added in the order given.
    ''' </summary>
    Public Shared Function CreateCommand(ByVal sql As String, ByVal ParamArray args As SqlParameter()) As SqlCommand
        Dim s = SessionManager.GetCurrentSession
        Dim cmd = CType(s.Connection.CreateCommand, SqlCommand)
        cmd.CommandText = sql
        cmd.CommandType = CommandType.Text
        cmd.CommandTimeout = SessionManager.GetCommandTimeout
        For Each arg In args
            cmd.Parameters.Add(arg)
        Next
        s.Transaction.Enlist(cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' Using disposes the command afterwards. The connection belongs to the session and is not
    ''' closed by this.
    ''' </summary>
    Public Shared Sub ExecuteNonQuery(ByVal sql As String, Optional ByVal isText As Boolean = True)
        Using cmd = CurrentSession.CreateCommand(sql, isText)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Sub Delete(ByVal obj As Object)
        Dim s = SessionManager.GetCurrentSession
        If Not s.Transaction.IsActive Then
            LogWarn("Delete")
        End If
        s.Delete(obj)
    End Sub

    Public Shared Sub Evict(ByVal obj As Object)
        SessionManager.GetCurrentSession.Evict(obj)
    End Sub

    ''' <summary>
    ''' Calls ISession.Get, so an id with no row yields Nothing rather than a proxy.
    ''' </summary>
    Public Shared Function Load(Of T)(ByVal id As Object) As T
        Dim s = SessionManager.GetCurrentSession
        If Not s.Transaction.IsActive Then
            LogWarn("Load")
        End If
        Return s.Get(Of T)(id)
    End Function

    Public Shared Function Load(ByVal type As System.Type, ByVal id As Object) As Object
        Dim s = SessionManager.GetCurrentSession
        If Not s.Transaction.IsActive Then
            LogWarn("Load")
        End If
        Return s.Get(type, id)
    End Function

    Public Shared Sub Persist(ByVal obj As Object)
        Dim s = SessionManager.GetCurrentSession
        If Not s.Transaction.IsActive Then
            LogWarn("Persist")
        End If
        s.Save(obj)
    End Sub

    ''' <summary>
    ''' Lock with LockMode.None reattaches a detached object to the session without a version check
    ''' or a database lock.
    ''' </summary>
    Public Shared Sub Attach(ByVal obj As Object)
        SessionManager.GetCurrentSession.Lock(obj, LockMode.None)
    End Sub

    Public Shared Sub Update(ByVal obj As Object)
        Dim s = SessionManager.GetCurrentSession
        If Not s.Transaction.IsActive Then
            LogWarn("Update")
        End If
        s.Update(obj)
    End Sub

#End Region

#Region " Extra Session Methods "

    Public Shared Sub Flush()
        SessionManager.GetCurrentSession.Flush()
    End Sub

    Public Shared Function IsDirty() As Boolean
        Return SessionManager.GetCurrentSession.IsDirty
    End Function

    ''' <summary>
    ''' The StackTrace skips one frame, so the logged trace starts at the public method that called
    ''' LogWarn. Passing True captures file and line details where symbols exist.
    ''' </summary>
    Private Shared Sub LogWarn(ByVal name As String)
        Log.WarnFormat("{0} called without an active transaction!", name)
        Dim sb As New StringBuilder()
        sb.AppendLine("Stack Trace:")
        sb.AppendLine((New System.Diagnostics.StackTrace(1, True)).ToString)
        Log.Warn(sb.ToString)
    End Sub

#End Region

#End Region

End Class
