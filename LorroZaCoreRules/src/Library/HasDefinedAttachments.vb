' Boolean term that reports what the entity context's attachments answer from HasDefined for this
' node.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core

Namespace Library
  Friend NotInheritable Class HasDefinedAttachments
    Inherits Sydatra.Rules.Internals.BooleanTerm

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Sydatra.Rules.Context) As Boolean?
      ' The direct cast means evaluation with a plain Context rather than an EntityContext throws
      ' InvalidCastException instead of returning Nothing.
      Dim etx As EntityContext = CType(ctx, EntityContext)

      Return etx.Attachments.HasDefined(MyBase.Node)
    End Function

    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.TermFactory

      Friend Sub New()
        MyBase.New("has-defined-attachments", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Term
        Return New HasDefinedAttachments(node)
      End Function

    End Class

  End Class
End Namespace
