' Removes the JSON token defined under the node's ID from the context's JTokens store, which makes
' it the counterpart of define-json.
Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Removes a JSON block from the current scope.
    ''' </summary>
    Friend NotInheritable Class UndefineJSON
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("undefine-json", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New UndefineJSON(node)
            End Function
        End Class

        Private ReadOnly ID As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The ID is fixed when the action is built, so every execution undefines the same
            ' name.
            Me.ID = node.GetID()
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ctx.JTokens.Undefine(Me.Node, Me.ID)

            Return Control.Continue
        End Function

    End Class
End Namespace
