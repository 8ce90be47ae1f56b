' Date constant read from its parse node once, at construction, and returned unchanged on every
' evaluation whatever the context. Its Factory registers the date keyword with no sub-terms
' allowed.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class DateLiteral
    Inherits DateTerm

    Private ReadOnly Value As Date

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.Value = node.GetDateValue()
    End Sub

    Protected Overrides Function GetDateValue(ByVal ctx As Context) As Date?
      Return Me.Value
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("date", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New DateLiteral(node)
      End Function
    End Class
  End Class
End Namespace
