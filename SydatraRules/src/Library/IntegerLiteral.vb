' Integer constant read once from its parse node at construction and returned on every evaluation
' whatever the context. Its Factory registers the int keyword with no sub-terms allowed.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class IntegerLiteral
    Inherits IntegerTerm

    Private ReadOnly Value As Integer

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.Value = node.GetIntegerValue()
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
      Return Me.Value
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("int", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New IntegerLiteral(node)
      End Function
    End Class
  End Class
End Namespace
