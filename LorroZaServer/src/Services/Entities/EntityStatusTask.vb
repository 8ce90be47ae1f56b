' Activates or deactivates a batch of entities as a tracked service task and returns the task id.
' Each requested id is loaded and changed in its own transaction, so one failure does not undo the
' others. A status change cascades down through the entity's live components. Activate or
' Deactivate rule sets run for explicit changes, and a rule error aborts only that entity via
' RollbackException.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks

Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Rules

Namespace Services.Entities

  Friend NotInheritable Class EntityStatusTask
    Inherits ServiceTask

    Private ReadOnly Request As SetStatusRequest

    Private Sub New(req As SetStatusRequest)
      Request = req
    End Sub


    ''' <summary>
    ''' Starts the task with SetStatusTask as its body and returns a TaskDTO carrying the task id.
    ''' </summary>
    Friend Shared Function Run(req As SetStatusRequest) As TaskDTO
      Dim task = New EntityStatusTask(req)
      task.RunTask(AddressOf task.SetStatusTask, Nothing)
      Return New TaskDTO(task.Id)
    End Function

    Protected Sub SetStatusTask(state As Object)
      ' A null or empty id list ends the task with no steps and no messages.
      If Request.EntityIds Is Nothing Then Return
      If Request.EntityIds.Count = 0 Then Return
      '
      AddSteps(Request.EntityIds.Count)
      Using New CoreSession()
        ChangeStatus()
      End Using
    End Sub

    Private Sub ChangeStatus()
      ' Permission denials are counted rather than reported per entity, giving one summary error
      ' after the loop.
      Dim notAllowedCount As Integer
      For Each id As Integer In Request.EntityIds
        Try
          Using New CoreTransaction
            Dim ent = EntityBase.Load(id)
            If ent IsNot Nothing Then

              If Request.Active Then
                SetInfo("Activating '{0}' ...", ent.Name)
              Else
                SetInfo("Deactivating '{0}' ...", ent.Name)
              End If

              If ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.ChangeEntityStatus) Then
                ChangeStatus(ent)
              Else
                notAllowedCount += 1
              End If
            End If
          End Using
        Catch ex1 As RollbackException
          ' ExecRules has already recorded the rule messages, so only the failure flag is set and
          ' the session is rebound before the next id.
          Failed = True
          SessionManager.RebindSession()
        Catch ex2 As Exception
          Log.Error("SetStatus failed!", ex2)
          AddError(ex2.Message)
          Failed = True
          SessionManager.RebindSession()
        End Try
        ' Runs for every id, including missing, denied and failed ones, so the step total set by
        ' AddSteps is reached.
        NextStep()
      Next
      '
      If notAllowedCount > 0 Then
        AddError(My.Resources.ENT_STATUS_CHANGE_NOT_ALLOWED, notAllowedCount)
      End If
    End Sub
    ''' <summary>
    ''' Only Inactive to Active on activation and Active to Inactive on deactivation do work; every
    ''' other status, recycle-bin states included, only yields a warning.
    ''' </summary>
    Private Sub ChangeStatus(ent As EntityBase)
      If Request.Active Then
        Select Case ent.Status
          Case EntityStatus.Active
            AddWarn(My.Resources.ENT_STATUS_ALREADY_ACTIVE, ent.Name)
          Case EntityStatus.Inactive
            ApplyStatus(ent, EntityStatus.Active, EntityStatus.Active)
          Case EntityStatus.ImplicitlyInactive
            AddWarn(My.Resources.ENT_STATUS_ANCESTOR_INACTIVE, ent.Name)
          Case Else
            AddWarn(My.Resources.ENT_STATUS_IN_RECYCLE_BIN, ent.Name)
        End Select
      Else
        Select Case ent.Status
          Case EntityStatus.Active
            ApplyStatus(ent, EntityStatus.Inactive, EntityStatus.ImplicitlyInactive)
          Case EntityStatus.Inactive
            AddWarn(My.Resources.ENT_STATUS_ALREADY_INACTIVE, ent.Name)
          Case EntityStatus.ImplicitlyInactive
            AddWarn(My.Resources.ENT_STATUS_ALREADY_INACTIVE, ent.Name)
          Case Else
            AddWarn(My.Resources.ENT_STATUS_IN_RECYCLE_BIN, ent.Name)
        End Select
      End If
    End Sub

    Private Sub ApplyStatus(ent As EntityBase, status As EntityStatus, childStatus As EntityStatus)
      If ent.Status <> status Then
        ' Rules are skipped when an explicitly Inactive descendant becomes ImplicitlyInactive. For
        ' example, deactivating Active A with Inactive child B runs Deactivate rules for A only,
        ' and B is demoted silently.
        Dim execRules = Not (ent.Status = EntityStatus.Inactive AndAlso status = EntityStatus.ImplicitlyInactive)
        '
        ent.Status = status
        If execRules Then
          If Request.Active Then
            Me.ExecRules(RuleEvent.Entity.Activate, ent, "activate")
          Else
            Me.ExecRules(RuleEvent.Entity.Deactivate, ent, "deactivate")
          End If
        End If
      End If
      ' Children are collected even when this entity's own status was unchanged, so the cascade
      ' still reaches its components; Obsolete and Deleted components are left alone.
      Dim cmps As New List(Of EntityBase)
      For Each c In ent.Components
        If c.Status <> EntityStatus.Obsolete AndAlso c.Status <> EntityStatus.Deleted Then
          cmps.Add(c)
        End If
      Next
      If cmps.Count > 0 Then
        If Request.Active Then
          SetInfo("Activating children of '{0}' ...", ent.Name)
        Else
          SetInfo("Deactivating children of '{0}' ...", ent.Name)
        End If
        For Each c In cmps
          ' Descendants get childStatus for both arguments. On activation, this also turns explicitly
          ' Inactive descendants Active.
          ApplyStatus(c, childStatus, childStatus)
        Next
      End If
    End Sub

    Private Sub ExecRules(eventID As Guid, ent As EntityBase, mode As String)
      Dim rs = RuleSetCache.Instance.GetRuleSet(eventID)
      If rs Is Nothing Then Return
      Dim args = New EntityContextArgs(Me, True, True) With {.EntityID = ent.Id}
      Dim ctx = New EntityContext(args)
      rs.Execute(ctx)
      '
      If ctx.HasErrors Then
        Dim log = CreateError("Cannot {0} {1}:", mode, ent.Name)
        For Each x In ctx.Errors
          log.AddError(x)
        Next
        AddMessage(log)
        ' Aborts the current entity's transaction, including changes already made earlier in its
        ' cascade; ChangeStatus catches it and continues with the remaining ids.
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

  End Class

End Namespace
