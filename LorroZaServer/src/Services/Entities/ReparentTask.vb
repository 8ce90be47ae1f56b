' Moves a batch of entities under one target parent, or to root level when no parent id is given,
' as a tracked service task. The parent is loaded and permission-checked once up front. Each
' entity is then moved in its own transaction after checks for permission, allowed parent type and
' an unchanged position. Allowed parent types are cached per entity type for the whole run, and a
' Reparent rule error rolls back only that entity.
Imports LorroZa
Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Rules

Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Rules

Namespace Services.Entities

  Friend NotInheritable Class ReparentTask
    Inherits ServiceTask
    '
    Private ReadOnly Request As ReparentRequest
    ''' <summary>
    ''' Maps an entity type id to the ids of the types allowed as its parent; IsValidParent fills it
    ''' lazily and reuses it across all entities of the run.
    ''' </summary>
    Private ReadOnly ParentTypes As New Dictionary(Of Integer, HashSet(Of Integer))

    Private Sub New(req As ReparentRequest)
      Request = req
    End Sub

    Friend Shared Function Run(req As ReparentRequest) As TaskDTO
      Dim task = New ReparentTask(req)
      task.RunTask(AddressOf task.Reparent, Nothing)
      Return New TaskDTO(task.Id)
    End Function

    Private Sub Reparent(state As Object)
      ' A null or empty list warns and returns before any steps are added.
      If Request.EntityIDs Is Nothing OrElse Request.EntityIDs.Count = 0 Then
        AddWarn("Nothing to move.")
        Return
      End If
      '
      Using New CoreSession()
        ReparentEntities()
      End Using
    End Sub

#Region " Reparent "

    Private Sub ReparentEntities()
      ' Resolved outside the per-entity transactions; Nothing means the entities become root
      ' entities.
      Dim parent = GetParent()
      '
      AddSteps(Request.EntityIDs.Count)
      '
      For Each id As Integer In Request.EntityIDs
        Try
          Using New CoreTransaction()
            Dim ent = EntityBase.Load(id)
            If ent IsNot Nothing Then
              ReparentEntity(ent, parent)
            End If
          End Using
        Catch ex1 As RollbackException
          Failed = True
          SessionManager.RebindSession()
        Catch ex2 As Exception
          AddError(ex2.Message)
          Log.Error("Move failed!", ex2)
          Failed = True
          SessionManager.RebindSession()
        End Try
        NextStep()
      Next
    End Sub

    Private Sub ReparentEntity(ent As EntityBase, parent As EntityBase)
      AddInfo("Moving '{0}' ...", ent.Name)
      If Not ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.ReparentEntity) Then
        Skip(ent, "You are not allowed to move this entity.")
        Return
      End If
      '
      If Not IsValidParent(ent, parent) Then
        Return
      End If
      '
      ent.HasParentChanged = False
      ent.PreviousParentID = ent.GetParentID
      ' With an existing parent, the move is skipped if that parent is the target; otherwise the
      ' entity is detached from its old parent. Without one, a root-to-root move is skipped.
      If ent.PreviousParentID IsNot Nothing Then
        If parent IsNot Nothing Then
          If parent.Id = ent.PreviousParentID.Value Then
            Skip(ent, "The entity is already a child of the parent.")
            Return
          End If
        End If
        ent.GetParent.Components.Remove(ent)
      Else
        If parent Is Nothing Then
          Skip(ent, "The entity is already a root entity.")
          Return
        End If
      End If
      If parent IsNot Nothing Then
        parent.Components.Add(ent)
      End If
      ent.HasParentChanged = True
      ' The session is flushed before the Reparent rules run, so the new parent link is written
      ' out first; a rule error then throws RollbackException out of this entity's transaction.
      CurrentSession.Flush()
      ExecRules(ent)
    End Sub
    Private Sub ExecRules(ent As EntityBase)
      Dim rs = RuleSetCache.Instance.GetRuleSet(RuleEvent.Entity.Reparent)
      If rs Is Nothing Then Return
      Dim args = New EntityContextArgs(Me, True, True) With {.EntityID = ent.Id}
      Dim ctx = New EntityContext(args)
      rs.Execute(ctx)
      '
      If ctx.HasErrors Then
        Dim log = CreateError("Cannot move {0}:", ent.Name)
        For Each x In ctx.Errors
          log.AddError(x)
        Next
        AddMessage(log)
        Throw New RollbackException()
      End If
      If ctx.HasAlerts Then
        Dim log = CreateInfo("Alerts:")
        For Each x In ctx.Alerts
          log.AddInfo(x)
        Next
        AddMessage(log)
      End If
      ctx.Flush()
    End Sub

#End Region


#Region " Helpers "

    Private Function GetParent() As EntityBase
      If Not Request.ParentID.HasValue Then Return Nothing
      Using New CoreTransaction
        '
        Dim par As EntityBase = EntityBase.Load(Request.ParentID.Value)
        If par Is Nothing Then FailTask("Parent not found.")
        If Not par.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.AddChildren) Then FailTask("You do not have permissions to add children to the selected parent.")

        Return par
      End Using
    End Function

    Private Function IsValidParent(ent As EntityBase, parent As EntityBase) As Boolean
      If parent Is Nothing Then
        ' Moving to root is allowed only for types flagged IsRoot.
        If Not ent.Type.IsRoot Then
          Skip(ent, "Parent is required.")
          Return False
        End If
      Else
        Dim parentTypeIds As HashSet(Of Integer) = Nothing
        If Not ParentTypes.TryGetValue(ent.Type.Id, parentTypeIds) Then
          parentTypeIds = New HashSet(Of Integer)()
          ' For example, a type whose GetParentTypes yields types 3 and 7 caches {3, 7}, and a
          ' parent of type 5 is then rejected.
          For Each eType In ent.Type.GetParentTypes()
            parentTypeIds.Add(eType.Id)
          Next
          ParentTypes(ent.Type.Id) = parentTypeIds
        End If

        If Not parentTypeIds.Contains(parent.Type.Id) Then
          Skip(ent, $"Moving a {ent.Type.Name} to a {parent.Type.Name} is not supported.")
          Return False
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Each skip becomes one warning headed by the entity name, with the reason nested under it;
    ''' args fill the reason's format placeholders.
    ''' </summary>
    Private Sub Skip(ent As EntityBase, fmt As String, ParamArray args() As Object)
      Dim log = CreateWarn("Skipping {0} ...", ent.Name)
      log.AddWarn(fmt, args)
      AddMessage(log)
    End Sub

#End Region

  End Class

End Namespace
