Imports System
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' Start a newly initialize stopwatch or resume capturing time.
    Friend NotInheritable Class StopwatchStart
        Inherits ActionBase

        Private ReadOnly ID As String

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            ' Invoke the base constructor.
            MyBase.New(node)
            ' ID is Nothing when the node has no id attribute. Start without an id therefore uses
            ' the same key as the other stopwatch actions without one.
            ID = node.GetID(Nothing)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ctx.StopWatches.Start(ID)
            Return Control.Continue
        End Function

        ' Action factory.
        ' <stopwatch-start [id="id"] />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("stopwatch-start", 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New StopwatchStart(node)
            End Function

        End Class

    End Class

End Namespace
