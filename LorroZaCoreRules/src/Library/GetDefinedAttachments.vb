' String term that returns what the entity context's attachment collection yields from GetDefined
' for this node. It casts the context directly to EntityContext, so evaluating it with any other
' context type throws InvalidCastException.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core

Namespace Library
  Friend NotInheritable Class GetDefinedAttachments
    Inherits Sydatra.Rules.Internals.StringTerm

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
      Return CType(ctx, EntityContext).Attachments.GetDefined(MyBase.Node)
    End Function

    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.TermFactory

      Friend Sub New()
        MyBase.New("get-defined-attachments", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Term
        Return New GetDefinedAttachments(node)
      End Function

    End Class

  End Class
End Namespace
