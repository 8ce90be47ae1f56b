' Five actions report progress to the service task of an EntityContext. Each one casts the
' context, and does nothing when GetServiceTask returns Nothing, so the same rules can run outside
' a task. TaskAddSteps and TaskNextStep pass a step count. The count comes from the first sub-term
' evaluated on each run, or else from the node's "count" value fixed at compile time, which
' defaults to 1. TaskAction, TaskWarn and TaskInfo format all their sub-terms into one message
' with ctx.Format. They call the task only when the result has visible text, so a blank message
' never replaces the current action or adds an empty log line. Every action returns Control.None.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Server.Services.Tasks

Namespace Actions

    ''' <summary>
    ''' Passes a step count to task.AddSteps.
    ''' </summary>
    Friend NotInheritable Class TaskAddSteps
        Inherits ActionBase

        Private ReadOnly Count As Integer
        Private ReadOnly CountTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' A sub-term takes precedence over the count attribute. Only one of CountTerm and
            ' Count is used.
            If (node.SubTerms.Count > 0) Then
                Me.CountTerm = node.SubTerms(0)
            Else
                Me.Count = node.GetInteger("count", 1)
            End If
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim task = DirectCast(ctx, EntityContext).GetServiceTask
            If (Not task Is Nothing) Then
                Dim iCount = Me.GetCount(ctx)
                ' A count term that evaluates to Nothing skips the call. A fixed count always has
                ' a value.
                If (iCount.HasValue) Then
                    task.AddSteps(iCount.Value)
                End If
            End If

            Return Control.None
        End Function

        Private Function GetCount(ByVal ctx As Context) As Integer?
            If (Me.CountTerm Is Nothing) Then
                Return Me.Count
            Else
                Return Me.CountTerm.GetInteger(ctx)
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("task-add-steps", 0, 1, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New TaskAddSteps(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Passes a step count to task.NextStep, using the same count rules as TaskAddSteps.
    ''' </summary>
    Friend NotInheritable Class TaskNextStep
        Inherits ActionBase

        Private ReadOnly Count As Integer
        Private ReadOnly CountTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            If (node.SubTerms.Count > 0) Then
                Me.CountTerm = node.SubTerms(0)
            Else
                Me.Count = node.GetInteger("count", 1)
            End If
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim task = DirectCast(ctx, EntityContext).GetServiceTask
            If (Not task Is Nothing) Then
                Dim iCount = Me.GetCount(ctx)
                ' A count term that evaluates to Nothing skips NextStep entirely.
                If (iCount.HasValue) Then
                    task.NextStep(iCount.Value)
                End If
            End If

            Return Control.None
        End Function

        Private Function GetCount(ByVal ctx As Context) As Integer?
            If (Me.CountTerm Is Nothing) Then
                Return Me.Count
            Else
                Return Me.CountTerm.GetInteger(ctx)
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("task-next-step", 0, 1, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New TaskNextStep(node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Formats its sub-terms into text and passes it to task.SetAction.
    ''' </summary>
    Friend NotInheritable Class [TaskAction]
        Inherits ActionBase

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim task = DirectCast(ctx, EntityContext).GetServiceTask
            If (Not task Is Nothing) Then
                Dim s = ctx.Format(Me.Node, Me.Node.SubTerms)
                If (s Is Nothing) Then s = String.Empty

                ' A message of only spaces is dropped, so the task's current action stays as it
                ' was.
                If Not (String.IsNullOrWhiteSpace(s)) Then
                    task.SetAction(s)
                End If
            End If

            Return Control.None
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("task-action", 0, Integer.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New [TaskAction](node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Formats its sub-terms into a warning and passes it to task.AddWarn when it has visible text.
    ''' </summary>
    Friend NotInheritable Class [TaskWarn]
        Inherits ActionBase

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim task = DirectCast(ctx, EntityContext).GetServiceTask
            If (Not task Is Nothing) Then
                Dim s = ctx.Format(Me.Node, Me.Node.SubTerms)
                If (s Is Nothing) Then s = String.Empty

                If Not (String.IsNullOrWhiteSpace(s)) Then
                    task.AddWarn(s)
                End If
            End If

            Return Control.None
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("task-warn", 0, Integer.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New [TaskWarn](node)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Formats its sub-terms into an info message and passes it to task.AddInfo when it has visible
    ''' text.
    ''' </summary>
    Friend NotInheritable Class TaskInfo
        Inherits ActionBase

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim task = DirectCast(ctx, EntityContext).GetServiceTask
            If (Not task Is Nothing) Then
                Dim s = ctx.Format(Me.Node, Me.Node.SubTerms)
                If (s Is Nothing) Then s = String.Empty

                If Not (String.IsNullOrWhiteSpace(s)) Then
                    task.AddInfo(s)
                End If
            End If

            Return Control.None
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("task-info", 0, Integer.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New TaskInfo(node)
            End Function

        End Class

    End Class

End Namespace
