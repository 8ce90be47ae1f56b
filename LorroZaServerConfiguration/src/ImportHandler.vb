' Provides the base for configuration import handlers. Each handler gets three overridable phases,
' PreImport, Import and Update, which do nothing by default, and receives its section's XML root.
' The shared helpers read optional child values: a missing element or a blank value yields null or
' the given default, while a malformed value throws. Warnings, info, actions and failure are
' forwarded to the owning ImportTask, so all handlers report through one task.
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Logging
Imports NHibernate

Friend MustInherit Class ImportHandler

  Protected ReadOnly Task As ImportTask
  Protected ReadOnly Log As ILog

  Protected Sub New(task As ImportTask)
    Log = LogManager.GetLogger(Me)
    Me.Task = task
  End Sub

  Friend Overridable Sub PreImport(root As XElement)
    'Do nothing.
  End Sub

  Friend Overridable Sub Import(root As XElement)
    'Do nothing.
  End Sub

  Friend Overridable Sub Update(root As XElement)
    'Do nothing.
  End Sub

#Region " Utility Methods "

  ''' <summary>
  ''' The Get helpers read only the first element of the sequence, e.g. root.Elements("name"), and
  ''' ignore any later duplicates.
  ''' </summary>
  Protected Shared Function GetDate(src As IEnumerable(Of XElement)) As Date?
    Return ParseDate(GetString(src))
  End Function

  Protected Shared Function GetEnum(Of T As Structure)(src As IEnumerable(Of XElement)) As T?
    Return ParseEnum(Of T)(GetString(src))
  End Function

  Protected Shared Function GetEnum(Of T As Structure)(src As IEnumerable(Of XElement), def As T) As T
    Return ParseEnum(GetString(src), def)
  End Function

  Protected Shared Function GetInteger(src As IEnumerable(Of XElement)) As Integer?
    Return ParseInteger(GetString(src))
  End Function

  Protected Shared Function GetInteger(src As IEnumerable(Of XElement), def As Integer) As Integer
    Return ParseInteger(GetString(src), def)
  End Function

  Protected Shared Function GetString(src As IEnumerable(Of XElement)) As String
    Dim elem As XElement = src.FirstOrDefault
    If elem Is Nothing Then Return Nothing
    Return elem.Value.TrimOrNull
  End Function

  Protected Shared Function ParseBoolean(str As String, def As Boolean) As Boolean
    If String.IsNullOrWhiteSpace(str) Then Return def
    Return Boolean.Parse(str)
  End Function

  Protected Shared Function ParseDate(str As String) As Date?
    If String.IsNullOrWhiteSpace(str) Then Return Nothing
    Return Date.Parse(str)
  End Function

  ''' <summary>
  ''' Enum names match case-insensitively, e.g. "active" parses to a member named Active. Unknown
  ''' names throw.
  ''' </summary>
  Protected Shared Function ParseEnum(Of T As Structure)(str As String) As T?
    If String.IsNullOrWhiteSpace(str) Then Return Nothing
    Return CType([Enum].Parse(GetType(T), str, True), T)
  End Function

  Protected Shared Function ParseEnum(Of T As Structure)(str As String, def As T) As T
    If String.IsNullOrWhiteSpace(str) Then Return def
    Return CType([Enum].Parse(GetType(T), str, True), T)
  End Function

  Protected Shared Function ParseInteger(str As String) As Integer?
    If String.IsNullOrWhiteSpace(str) Then Return Nothing
    Return Integer.Parse(str)
  End Function

  Protected Shared Function ParseInteger(str As String, def As Integer) As Integer
    If String.IsNullOrWhiteSpace(str) Then Return def
    Return Integer.Parse(str)
  End Function

  ''' <summary>
  ''' Wraps the given query in EXISTS, so any returned row counts as a conflict. In that case msg is
  ''' logged as a warning and the whole task is failed.
  ''' </summary>
  Protected Sub PreImportCheck(sql As String, msg As String)
    sql = $"SELECT CASE WHEN EXISTS ({sql}) THEN 1 ELSE 0 END;"
    Using New DataSession
      If CurrentSession.CreateSQLQuery(sql, False).Result(Of Integer)() = 1 Then
        AddWarn(msg)
        FailTask("Configuration cannot be imported.")
      End If
    End Using
  End Sub

  Protected Sub FailTask(fmt As String, ParamArray args() As Object)
    Task.FailTask(fmt, args)
  End Sub

  Protected Sub AddWarn(fmt As String, ParamArray args() As Object)
    Task.AddWarn(fmt, args)
  End Sub

  Protected Sub AddInfo(fmt As String, ParamArray args() As Object)
    Task.AddInfo(fmt, args)
  End Sub

  Protected Sub SetAction(fmt As String, ParamArray args() As Object)
    Task.SetAction(fmt, args)
  End Sub

#End Region

End Class
