' Resets a stopwatch held by the rule context. The id is read once from the node at construction
' and defaults to Nothing when absent. Each execution passes that id to the context's stopwatch
' collection and continues.
Imports System
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' Reset a stopwatch.
    Friend NotInheritable Class StopwatchReset
        Inherits ActionBase

        Private ReadOnly ID As String

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            ' Invoke the base constructor.
            MyBase.New(node)
            ' The Nothing default lets a node without an id still build. How Reset treats a
            ' Nothing id is decided by ctx.StopWatches.
            ID = node.GetID(Nothing)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ctx.StopWatches.Reset(ID)
            Return Control.Continue
        End Function

        ' Action factory.
        ' <stopwatch-reset [id="id"] />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("stopwatch-reset", 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New StopwatchReset(node)
            End Function

        End Class

    End Class

End Namespace
