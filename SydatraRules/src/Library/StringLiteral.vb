' String constant read once from its parse node at construction and returned on every evaluation
' whatever the context. Its Factory registers the string keyword with no sub-terms allowed.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class StringLiteral
    Inherits StringTerm

    Private ReadOnly Value As String

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.Value = node.GetStringValue()
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
      Return Me.Value
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("string", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New StringLiteral(node)
      End Function
    End Class
  End Class
End Namespace
