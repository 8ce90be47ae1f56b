' The flush action takes no terms. It calls CurrentSession.Flush when it runs and returns
' Control.None, so the enclosing rules go on to the next action.
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class [FlushSession]
        Inherits ActionBase

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            CurrentSession.Flush()
            Return Control.None
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("flush", 0, 0, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New FlushSession(node)
            End Function

        End Class

    End Class

End Namespace
