' Assigns the last sub-term to each of the sub-terms before it, in their written order, by calling
' AssignTo on each target with the same value term.
Imports Sydatra.Rules.Internals


Namespace Actions
    ''' <summary>
    ''' Sets one or more targets to the last value specified, i.e. D$, D$, ... To X$"String"
    ''' </summary>
    Friend NotInheritable Class AssignTo
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New({"set", "assign"}, 2, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New AssignTo(node)
            End Function
        End Class

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' The last term is handed over unevaluated, so each target's AssignTo decides how it
            ' is evaluated. Example: four sub-terms give n = 3 targets.
            Dim value As Term = Me.Node.SubTerms.Last()
            Dim n As Integer = Me.Node.SubTerms.Count - 1

            For Each Item In Me.Node.SubTerms.Take(n)
                Item.AssignTo(ctx, value)
            Next

            Return Control.Continue
        End Function

    End Class
End Namespace
