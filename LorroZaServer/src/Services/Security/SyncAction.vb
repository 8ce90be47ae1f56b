' Base for rule actions that start a synchronization task and block until it finishes. Execute
' requires Windows authentication and an entity context running a job, then calls the subclass's
' RunTask. It then polls that task every half second, copying its status messages to the job's
' task or, when there is none, into the context's error and alert lists.
Imports Sydatra.Logging
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks

Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Security
Imports System.Threading

Namespace Services.Security

  ''' <summary>
  ''' Base class for synchronization actions.
  ''' </summary>
  Friend MustInherit Class SyncAction
    Inherits ActionBase

#Region " Fields "

    ''' <summary>
    ''' Set per instance from the runtime type, so each subclass logs under its own type name.
    ''' </summary>
    Protected ReadOnly Log As ILog

#End Region

    Protected MustOverride Function RunTask(ByVal ctx As Sydatra.Rules.Context) As TaskDTO

#Region " Constructors "

    Protected Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      Log = LogManager.GetLogger(Me.GetType)
    End Sub

#End Region

#Region " Public Methods "

    Protected NotOverridable Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control

      If (Not IsWindowsAuth()) Then
        Throw New RuleException(Node, "Windows Authentication is required.")
      End If

      ' DirectCast throws if the context is not an EntityContext.
      Dim etx = DirectCast(ctx, EntityContext)

      If (Not etx.IsJob) Then
        Throw New RuleException(Node, "({0}) requires an active job.", Keyword)
      End If

      Dim task = RunTask(ctx)
      PollTask(etx, task.TaskID)

      Return Control.Continue

    End Function

#End Region

#Region " Private Methods "

    Private Shared Function GetAuthMode() As AuthenticationMode
      Return Core.Settings.SystemSetting.GetAuthMode()
    End Function

    Private Shared Function IsWindowsAuth() As Boolean
      Return (GetAuthMode() = AuthenticationMode.Windows)
    End Function

    Private Sub PollTask(ByVal etx As EntityContext, ByVal taskID As Guid)

      ' Polling ends only when the task can no longer be found or its status reports Complete.
      ' There is no timeout.
      Do

        Thread.Sleep(500)

        Dim ut = ServiceTask.GetTask(taskID)
        If ut Is Nothing Then Exit Do

        Dim status = ut.GetTaskStatus()
        For Each msg In status.Messages
          If etx.Task IsNot Nothing Then
            etx.Task.AddMessage(msg)
          Else
            Call AddMessages(etx, msg)
          End If
        Next

        If status.Complete Then Exit Do

      Loop

      Return

    End Sub

    Private Sub AddMessages(ByVal ctx As Sydatra.Rules.Context, ByVal msg As TaskMessageDTO, Optional ByVal depth As Integer = 0)

      Dim m = msg.Message
      If depth > 0 Then
        ' Nested messages get one dash per level, so a depth-2 message 'x' is added as '-- x'.
        ' Error-level messages go to Errors and all other levels go to Alerts.
        m = New String("-"c, depth) & " " & m
      End If
      If msg.Level = TaskMessageLevel.Error Then
        ctx.Errors.Add(m)
      Else
        ctx.Alerts.Add(m)
      End If

      If msg.SubMessages Is Nothing Then Return
      For Each sub_msg In msg.SubMessages
        Call AddMessages(ctx, sub_msg, depth + 1)
      Next

    End Sub

#End Region

  End Class ' SyncAction

End Namespace
