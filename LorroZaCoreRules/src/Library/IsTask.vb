' Boolean term that is true exactly when the entity context carries a task. TaskAction,
' TaskAddSteps and TaskNextStep silently skip their work when Task is Nothing; this term lets a
' rule test the same condition up front.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core

Namespace Library
  Friend NotInheritable Class IsTask
    Inherits Sydatra.Rules.Internals.BooleanTerm

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Sydatra.Rules.Context) As Boolean?
      Dim etx As EntityContext = CType(ctx, EntityContext)

      Return (Not etx.Task Is Nothing)
    End Function

    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.TermFactory

      Friend Sub New()
        MyBase.New("is-task", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Term
        Return New IsTask(node)
      End Function

    End Class

  End Class
End Namespace
