' A term with no operands that stands in for a named variable. It resolves the actual variable
' term through ctx.Variables by node and ID each time a target is requested. The factory registers
' it under "var".
Imports Sydatra.Rules.Internals

Namespace Terms

  Friend NotInheritable Class VariableProxy : Inherits TermProxy

    Private ReadOnly ID As String

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      Me.ID = node.GetID()
    End Sub

    Protected Overrides Function GetTarget(ctx As Context) As Term
      ' The lookup runs on every call, so the resolved term always comes from the Context passed
      ' in.
      Return ctx.Variables.GetVariable(Me.Node, Me.ID)
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("var", min:=0, max:=0)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Term
        Return New VariableProxy(node)
      End Function

    End Class

  End Class

End Namespace
