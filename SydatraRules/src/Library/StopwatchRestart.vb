Imports System
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' Restart a stopwatch and resume capturing time.
    Friend NotInheritable Class StopwatchRestart
        Inherits ActionBase

        Private ReadOnly ID As String

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            ' Invoke the base constructor.
            MyBase.New(node)
            ' ID is Nothing when the node has no id attribute. It is passed unchanged to
            ' ctx.StopWatches, so every stopwatch action without an id uses the same key.
            ID = node.GetID(Nothing)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ctx.StopWatches.Restart(ID)
            Return Control.Continue
        End Function

        ' Action factory.
        ' <stopwatch-restart [id="id"] />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("stopwatch-restart", 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New StopwatchRestart(node)
            End Function

        End Class

    End Class

End Namespace
