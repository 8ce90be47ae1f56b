' Long constant read once from its parse node at construction and returned on every evaluation
' whatever the context. Its Factory registers the long keyword with no sub-terms allowed.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class LongLiteral
    Inherits LongTerm

    Private ReadOnly Value As Long

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.Value = node.GetLongValue()
    End Sub

    Protected Overrides Function GetLongValue(ByVal ctx As Context) As Long?
      Return Me.Value
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("long", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New LongLiteral(node)
      End Function
    End Class
  End Class
End Namespace
