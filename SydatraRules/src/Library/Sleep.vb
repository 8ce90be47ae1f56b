' Blocks the executing rule thread for a millisecond count read once from the node's "ms" option
' at construction, then lets execution continue; the factory registers it as "sleep" and marks it
' restricted.
Imports System.Threading
Imports Sydatra.Rules.Internals

Namespace Library

    'sleep
    '[SLEEP]
    'Basically, sleeps the specified time 
    'ms [ms]		INTEGER		The milliseconds to sleep for.
    Friend NotInheritable Class Sleep : Inherits ActionBase

        Private ReadOnly TimeoutMS As Integer

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.TimeoutMS = node.GetInteger("ms", Nothing)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' Every run waits the same time; Thread.Sleep yields the time slice on 0 and waits
            ' forever on -1.
            Thread.Sleep(Me.TimeoutMS)
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("sleep", 0, 0, 0, 0)
                Me.IsRestricted = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New Sleep(node)
            End Function
        End Class
    End Class
End Namespace
