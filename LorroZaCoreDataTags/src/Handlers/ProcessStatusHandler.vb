' Resolves a "status" or "stat" data tag to a process status and one of its properties. An
' explicit path value is read as a numeric id when it parses, otherwise as a string lookup; a
' blank value falls back to the status of the entity's process. With no further key the status
' name is returned. The audit keys query, through ProcessHandler.GetAuditSQL, the first or last
' date the entity held the status or the user recorded for it, binding "eid" and "sid".
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Processes

Namespace Handlers

  Friend NotInheritable Class ProcessStatusHandler
    Inherits DataTagHandler (Of ProcessStatusHandler)

    Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
      Get
        ' Two tag keys reach this handler, so "status" and "stat" behave the same.
        Return New String() {"status", "stat"}
      End Get
    End Property

    Public Overrides Function GetData(path As DataTagPath) As Object
      ' Nothing comes back silently when no value is given and there is no entity or process to
      ' read from.
      Dim status As ProcessStatus = Me.GetStatus(path):        If status Is Nothing Then Return Nothing
      If Not path.HasNext() Then Return status.Name

      Dim key As String = path.GetNextKey()
      Select Case key
        Case "id" : Return status.Id
        Case "customid", "cid" : Return status.CustomId

        Case "name" : Return status.Name
        Case "description", "desc" : Return status.Description
        Case "icon" : Return status.Icon

        Case "date.first", "df" : Return Me.GetAuditDate(path, status, True)
        Case "date.last", "dl" : Return Me.GetAuditDate(path, status, False)
        Case "user.first", "uf" : Return Me.GetAuditUser(path, status, True)
        Case "user.last", "ul" : Return Me.GetAuditUser(path, status, False)

        Case Else : Throw UnknownKey(path)
      End Select
    End Function

    Private Function GetAuditDate(path As DataTagPath, status As ProcessStatus, first As Boolean) As Object
      ' Without an entity the audit key is thrown as unknown instead of yielding an empty result.
      If path.Entity Is Nothing Then Throw DataTagHandler.UnknownKey(path)
      If path.Entity.Process Is Nothing Then Return Nothing

      ' Passing False as the second argument is what separates these status queries from the stage
      ' queries, which pass True.
      Dim q As NHibernate.IQuery = CurrentSession.CreateSQLQuery(ProcessHandler.GetAuditSQL(first, False, False), True)
      q.SetInt32("eid", path.Entity.Id)
      q.SetInt32("sid", status.Id)

      Return FormatDate(path, q.Result(Of DateTime?)())
    End Function

    Private Function GetAuditUser(path As DataTagPath, status As ProcessStatus, first As Boolean) As Object
      If path.Entity Is Nothing Then Throw DataTagHandler.UnknownKey(path)
      If path.Entity.Process Is Nothing Then Return Nothing

      ' The third argument True selects the user variant of the audit SQL; the date variant above
      ' passes False.
      Dim q As NHibernate.IQuery = CurrentSession.CreateSQLQuery(ProcessHandler.GetAuditSQL(first, False, True), True)
      q.SetInt32("eid", path.Entity.Id)
      q.SetInt32("sid", status.Id)

      Return GetUserData(path, q.Result(Of String)())
    End Function

    Private Function GetStatus(path As DataTagPath) As ProcessStatus
      If String.IsNullOrWhiteSpace(path.Value) Then
        If path.Entity Is Nothing Then Return Nothing
        If path.Entity.Process Is Nothing Then Return Nothing

        Return path.Entity.Process.Status
      End If

      Dim id As Integer = 0
      Dim status As ProcessStatus = Nothing

      ' For example "3" loads the status with id 3, while "Closed" goes to the string overload of
      ' Load.
      If Integer.TryParse(path.Value, id) Then
        status = ProcessStatus.Load(id)
      Else
        status = ProcessStatus.Load(path.Value)
      End If
      ' Not-found is raised only for an explicit value; the entity fallback never throws here.
      If status Is Nothing Then Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Status '{0}' not found!", path.Value)

      Return status
    End Function

  End Class

End Namespace
