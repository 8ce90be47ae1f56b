' Stops rule execution with a RuleException whose message is formatted from the node's sub-terms.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class [Throw]
    Inherits ActionBase

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ' If Format returns Nothing, the message falls back to "Fail!". Execute never returns a
      ' Control.
      Throw New RuleException(Me.Node, If(ctx.Format(Me.Node, Me.Node.SubTerms), "Fail!"))
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("throw", {"fail"}, 0, Integer.MaxValue, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New [Throw](node)
      End Function 'Create

    End Class

  End Class 'Throw

End Namespace
