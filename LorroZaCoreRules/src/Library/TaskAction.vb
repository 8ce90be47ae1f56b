' Sets the current task's action text, formatted from all of the node's sub-terms. When the entity
' context has no task, the terms are not formatted at all. A blank formatted result leaves the
' task's action unchanged.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core

Namespace Library
  Friend NotInheritable Class TaskAction
    Inherits Sydatra.Rules.Internals.ActionBase

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim etx As EntityContext = CType(ctx, EntityContext)

      If Not (etx.Task Is Nothing) Then
        ' A Nothing from Format becomes an empty string, which the blank check below then skips.
        Dim action As String = If(ctx.Format(MyBase.Node, MyBase.Node.SubTerms), String.Empty)

        If Not (String.IsNullOrWhiteSpace(action)) Then etx.Task.SetAction(action)
      End If

      Return Sydatra.Rules.Internals.Control.Continue
    End Function

    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Friend Sub New()
        MyBase.New("task-action", 0, Integer.MaxValue, 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New TaskAction(node)
      End Function

    End Class

  End Class

End Namespace
