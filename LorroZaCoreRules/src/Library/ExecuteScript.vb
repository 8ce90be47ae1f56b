' Runs the top-level actions of another named rule set inline, using the caller's context. The
' constructor reads the name and rejects it when the compiler context reports it as recursive. It
' then loads the rule set once, so load errors surface while the rule tree is built. At run time
' the rule set is fetched again from the cache, and its actions run in order until one returns
' something other than Continue.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core

Namespace Library
  Friend NotInheritable Class ExecuteScript
    Inherits Sydatra.Rules.Internals.ActionBase

    Private ReadOnly Name As String

    Private ReadOnly Property Parent As Sydatra.Rules.Internals.CompilerContext
      Get
        Return MyBase.Node.Context
      End Get
    End Property

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      Me.Name = node.GetName()

      ' Checked before GetRuleSet, so a name the compiler context already reports as recursive
      ' never reaches the cache.
      If (Me.Parent.IsRecursive(Me.Name)) Then
        Throw New Sydatra.Rules.RuleException(node, "Recursion is not supported.")
      End If

      ' The result is discarded; the call only surfaces load errors, wrapped by GetRuleSet, at
      ' build time.
      Me.GetRuleSet()
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim result As Sydatra.Rules.Internals.Control
      Dim rules As Sydatra.Rules.RuleSet = Me.GetRuleSet()

      ' A Nothing rule set means there is nothing to run, so the action simply continues.
      If (rules Is Nothing) Then
        result = Sydatra.Rules.Internals.Control.Continue
      Else
        result = Me.ExecuteRules(ctx, rules)
      End If

      Return result
    End Function

    Private Function ExecuteRules(ByVal ctx As Sydatra.Rules.Context, ByVal rules As Sydatra.Rules.RuleSet) As Sydatra.Rules.Internals.Control
      For Each action As Sydatra.Rules.Internals.Action In rules.Node.SubActions
        Dim control As Sydatra.Rules.Internals.Control = action.Execute(ctx)

        ' The first non-Continue control ends the loop, and it passes through ConsumeBreak before
        ' being returned to the caller.
        If (control <> Sydatra.Rules.Internals.Control.Continue) Then Return Sydatra.Rules.Internals.ActionBase.ConsumeBreak(control)
      Next

      Return Sydatra.Rules.Internals.Control.Continue
    End Function

    Private Function GetRuleSet() As Sydatra.Rules.RuleSet
      Try
        Return RuleSetCache.Instance.GetRuleSet(Me.Name, Me.Parent)
      Catch ex As Sydatra.Rules.RuleException
        ' Rollup wraps the cache's exception with this node and the script name, so the error
        ' carries the calling node as well as the original cause.
        Throw Sydatra.Rules.RuleException.Rollup(ex, Me.Node, Me.Name)
      End Try
    End Function

    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Friend Sub New()
        MyBase.New("execute", 0, 0, 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New ExecuteScript(node)
      End Function

    End Class

  End Class

End Namespace
