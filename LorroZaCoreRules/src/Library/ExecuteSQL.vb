' Formats all of the node's sub-terms into one SQL string through the rule context, runs it as a
' query on the current data session, and then lets the enclosing rule continue. The factory marks
' the action as restricted and creates one instance for each tree node.
Imports Sydatra.Data
Imports Sydatra.Rules.Internals
Imports NHibernate

Namespace Library
  Friend NotInheritable Class ExecuteSQL
    Inherits Sydatra.Rules.Internals.ActionBase

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim sql As String = ctx.Format(MyBase.Node, MyBase.Node.SubTerms)

      ' No exception is caught here, so a failing statement propagates out of Execute and the
      ' Continue below is never reached.
      Sydatra.Data.CurrentSession.CreateSQLQuery(sql, False).Execute()

      Return Sydatra.Rules.Internals.Control.Continue
    End Function

    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Friend Sub New()
        MyBase.New("sql-exec", 1, Integer.MaxValue, 0, 0)

        MyBase.IsRestricted = True
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New ExecuteSQL(node)
      End Function

    End Class

  End Class
End Namespace
