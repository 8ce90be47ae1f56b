Imports System
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' Stop a stopwatch from capturing time.
    Friend NotInheritable Class StopwatchStop
        Inherits ActionBase

        Private ReadOnly ID As String

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            ' Invoke the base constructor.
            MyBase.New(node)
            ' ID is Nothing when the node has no id. It is passed to ctx.StopWatches unchanged,
            ' matching start, reset and restart without an id.
            ID = node.GetID(Nothing)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ctx.StopWatches.Stop(ID)
            Return Control.Continue
        End Function

        ' Action factory.
        ' <stopwatch-stop [id="id"] />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("stopwatch-stop", 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New StopwatchStop(node)
            End Function

        End Class

    End Class

End Namespace
