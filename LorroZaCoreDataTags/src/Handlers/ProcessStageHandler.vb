' Resolves a "stage" data tag to a process stage and one of its properties. The stage comes from
' the path value, as a numeric id or else as a string lookup, or, when the value is blank, from
' the current stage of the path entity's process. With no further key the stage name is returned.
' The date and user keys run an SQL audit query from ProcessHandler.GetAuditSQL, bound to the
' entity id as "eid" and the stage id as "sid", to find when the entity was first or last at the
' stage and who was involved.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Processes

Namespace Handlers

  Friend NotInheritable Class ProcessStageHandler
    Inherits DataTagHandler (Of ProcessStageHandler)

    Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
      Get
        Return New String() {"stage"}
      End Get
    End Property

    Public Overrides Function GetData(path As DataTagPath) As Object
      ' A blank value with no entity or no process gives Nothing, so the tag yields no value
      ' instead of an error.
      Dim stage As ProcessStage = Me.GetStage(path):        If stage Is Nothing Then Return Nothing
      If Not path.HasNext() Then Return stage.Name

      Dim key As String = path.GetNextKey()
      Select Case key
        Case "id" : Return stage.Id
        Case "customid", "cid" : Return stage.CustomId

        Case "name" : Return stage.Name
        Case "description", "desc" : Return stage.Description
        Case "icon" : Return stage.Icon

        Case "date.first", "df" : Return Me.GetAuditDate(path, stage, True)
        Case "date.last", "dl" : Return Me.GetAuditDate(path, stage, False)
        Case "user.first", "uf" : Return Me.GetAuditUser(path, stage, True)
        Case "user.last", "ul" : Return Me.GetAuditUser(path, stage, False)

        Case Else : Throw UnknownKey(path)
      End Select
    End Function

    Private Function GetAuditDate(path As DataTagPath, stage As ProcessStage, first As Boolean) As Object
      ' Audit keys need an entity; without one the key is reported as unknown rather than yielding
      ' an empty result.
      If path.Entity Is Nothing Then Throw DataTagHandler.UnknownKey(path)
      ' An entity that has no process yields Nothing.
      If path.Entity.Process Is Nothing Then Return Nothing

      ' The second GetAuditSQL argument is True here and False in ProcessStatusHandler; the third
      ' is False for this date query and True for the user query.
      Dim q As NHibernate.IQuery = CurrentSession.CreateSQLQuery(ProcessHandler.GetAuditSQL(first, True, False), True)
      q.SetInt32("eid", path.Entity.Id)
      q.SetInt32("sid", stage.Id)

      ' A nullable DateTime is requested so the query's result is handed to FormatDate as
      ' DateTime?.
      Return FormatDate(path, q.Result(Of DateTime?)())
    End Function

    Private Function GetAuditUser(path As DataTagPath, stage As ProcessStage, first As Boolean) As Object
      If path.Entity Is Nothing Then Throw DataTagHandler.UnknownKey(path)
      If path.Entity.Process Is Nothing Then Return Nothing

      Dim q As NHibernate.IQuery = CurrentSession.CreateSQLQuery(ProcessHandler.GetAuditSQL(first, True, True), True)
      q.SetInt32("eid", path.Entity.Id)
      q.SetInt32("sid", stage.Id)

      ' The query's string result is formatted by the shared GetUserData helper, which applies any
      ' remaining path keys.
      Return GetUserData(path, q.Result(Of String)())
    End Function

    Private Function GetStage(path As DataTagPath) As ProcessStage
      If String.IsNullOrWhiteSpace(path.Value) Then
        If path.Entity Is Nothing Then Return Nothing
        If path.Entity.Process Is Nothing Then Return Nothing

        Return path.Entity.Process.Stage
      End If

      Dim id As Integer = 0
      Dim stage As ProcessStage = Nothing

      ' A value such as "42" loads by id 42, while "Review" uses the string overload; a name made
      ' only of digits therefore always goes to the id lookup.
      If Integer.TryParse(path.Value, id) Then
        stage = ProcessStage.Load(id)
      Else
        stage = ProcessStage.Load(path.Value)
      End If
      ' Only an explicit value that matches no stage raises ObjectNotFound; the blank-value branch
      ' above returns Nothing instead.
      If stage Is Nothing Then Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Stage '{0}' not found!", path.Value)

      Return stage
    End Function

  End Class

End Namespace
