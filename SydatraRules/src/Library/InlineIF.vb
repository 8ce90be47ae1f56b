' Proxy term that picks one of its sub-terms anew on each evaluation. It is registered as iif with
' the alias inline-if and takes two or three arguments.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class InlineIF
    Inherits TermProxy

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function GetTarget(ByVal ctx As Context) As Term
      ' With two arguments it acts like coalesce: the first sub-term if it has a value, otherwise
      ' the second, whether or not that one has a value.
      If (Me.Node.SubTerms.Count < 3) Then
        'e = COALESCE(a, b) = IIF(HasValue(a), a, b)
        Dim t1 As Term = Me.Node.SubTerms(0)

        If (t1.HasValue(ctx)) Then
          Return t1
        End If

        Return Me.Node.SubTerms(1)
      Else
        'e = IIF(a, b, c)
        Dim test As Boolean? = Me.Node.SubTerms(0).GetBoolean(ctx)

        ' A test with no value counts as false, so iif(null, b, c) resolves to c.
        If (test.HasValue AndAlso test.Value) Then
          Return Me.Node.SubTerms(1)
        Else
          Return Me.Node.SubTerms(2)
        End If
      End If
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("iif", New String() {"inline-if"}, 2, 3)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New InlineIF(node)
      End Function
    End Class
  End Class
End Namespace
