Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Sleeps for the specified number of milliseconds.
    ''' This action should only be used strategically in the most obscure and unusual scenarios.
    ''' </summary>
    Friend NotInheritable Class Sleep
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("sleep", 0, 0, 0, 0)
                ' Thread.Sleep blocks the calling thread for the whole wait.
                Me.IsRestricted = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New Sleep(node)
            End Function
        End Class

        Private ReadOnly TimeoutMS As Integer

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Read once at construction, so every run waits the same fixed time.
            Me.TimeoutMS = node.GetInteger("ms")
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' A value of -1 waits forever. Any other negative value makes Thread.Sleep throw
            ' ArgumentOutOfRangeException.
            System.Threading.Thread.Sleep(Me.TimeoutMS)
            Return Control.Continue
        End Function
    End Class
End Namespace
