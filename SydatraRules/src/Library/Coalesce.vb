' Proxy term that, on each evaluation, resolves to the first of its two or more sub-terms that has
' a value in the given context. When none has a value, it resolves to a new null constant tied to
' the same node.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class Coalesce
    Inherits TermProxy

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

    Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
      ' Assigning to a coalesce always raises a rule error naming its keyword, even when a
      ' sub-term could accept the value.
      Throw New RuleException(Me.Node, My.Resources.ERR_TERM_NOT_ASSIGNABLE, Me.Keyword)
    End Sub

    Protected Overrides Function GetTarget(ByVal ctx As Context) As Term
      For Each subTerm As Term In Me.Node.SubTerms

        If (subTerm.HasValue(ctx)) Then
          Return subTerm
        End If
      Next

      Return New NullConstant(Me.Node)
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("coalesce", 2, Integer.MaxValue)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New Coalesce(node)
      End Function
    End Class
  End Class
End Namespace
