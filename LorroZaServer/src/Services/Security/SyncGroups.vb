' Rule action keyed 'sync-groups' that runs the group synchronization task, while SyncAction
' handles the checks and polling. Its constructor is private, so instances come only from the
' nested Factory's Create.
Imports LorroZa.Core.Rules

Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Services.Security

  ''' <summary>
  ''' Synchronizes group information with Windows Authentication.
  ''' </summary>
  Friend NotInheritable Class SyncGroups
    Inherits SyncAction

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Protected Methods "

    Protected Overrides Function RunTask(ctx As Sydatra.Rules.Context) As Sydatra.Services.Tasks.TaskDTO
      ' Returns the task's DTO, whose TaskID SyncAction.Execute then polls until the task is
      ' complete or gone.
      Return SyncGroupTask.Run()
    End Function

#End Region

#Region " Factory "

    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("sync-groups", 0, 0, 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Action
        Return New SyncGroups(node)
      End Function

    End Class

#End Region

  End Class ' SyncGroups

End Namespace
