' Boolean term that is true when the running context's script name equals a configured name,
' ignoring case. The constructor checks that the script exists, so an unknown name fails when the
' rule is built rather than quietly yielding false. The factory marks the term as an override.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core

Namespace Library
  Friend NotInheritable Class IsScript
    Inherits Sydatra.Rules.Internals.BooleanTerm

    Private ReadOnly Name As String

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      Me.Name = node.GetName()

      If Not (RuleScript.Exists(Me.Name)) Then
        Throw New Sydatra.Rules.RuleException(node, "Script '{0}' not found.", Me.Name)
      End If
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Sydatra.Rules.Context) As Boolean?
      ' Ordinal, case-insensitive comparison: "Main" matches "MAIN".
      Return ctx.ScriptName.Equals(Me.Name, StringComparison.OrdinalIgnoreCase)
    End Function


    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.TermFactory

      Friend Sub New()
        MyBase.New("is-script", 0, 0)

        MyBase.IsOverride = True
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Term
        Return New IsScript(node)
      End Function

    End Class

  End Class
End Namespace
