' Moves the current task forward by a number of steps. The step count comes from the first
' sub-term at run time or, without sub-terms, from the "count" attribute, which defaults to 1.
' When there is no task, the count is never evaluated and the action simply continues.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core

Namespace Library
  Friend NotInheritable Class TaskNextStep
    Inherits Sydatra.Rules.Internals.ActionBase

    Private ReadOnly Count As Integer
    Private ReadOnly CountTerm As Sydatra.Rules.Internals.Term

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      ' The "count" attribute is read only when there is no sub-term, so a sub-term overrides it
      ' and Count is left at 0.
      If (node.SubTerms.Count > 0) Then
        Me.CountTerm = node.SubTerms(0)
      Else
        Me.Count = node.GetInteger("count", 1)
      End If
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim etx As EntityContext = CType(ctx, EntityContext)

      If Not (etx.Task Is Nothing) Then
        Dim stepCount As Integer? = Me.GetCount(ctx)

        ' NextStep is called only when the count has a value; a term evaluating to no integer
        ' makes this a no-op.
        If (stepCount.HasValue) Then etx.Task.NextStep(stepCount.Value)
      End If

      Return Sydatra.Rules.Internals.Control.Continue
    End Function

    Private Function GetCount(ByVal ctx As Sydatra.Rules.Context) As Integer?
      Dim result As Integer?

      If (Me.CountTerm Is Nothing) Then
        ' Without a term, the build-time Count (1 by default) is returned and always has a value.
        result = Me.Count
      Else
        result = Me.CountTerm.GetInteger(ctx)
      End If

      Return result
    End Function

    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Friend Sub New()
        MyBase.New("task-next-step", 0, 1, 0, 0)
      End Sub

      Public Overloads Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New TaskNextStep(node)
      End Function

    End Class

  End Class
End Namespace
