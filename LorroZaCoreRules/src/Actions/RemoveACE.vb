' Removes an identity's entry from an entity's ACL. The identity comes from an id term evaluated
' at run time, or else from the node's ID fixed now. If the node has neither, both arguments to
' LoadIdentity stay Nothing. When GetEntity returns Nothing, the action does nothing.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class RemoveACE
        Inherits ActionBase

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            Me.IDTerm = node.GetTerm("id", False)
            ' The node's ID is read only when there is no id term, so ID and IDTerm are never both
            ' set.
            If (Me.IDTerm Is Nothing) AndAlso (node.HasID) Then
                Me.ID = node.GetID
            End If
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim etx = DirectCast(ctx, EntityContext)
            Dim entity = etx.GetEntity(Me.Node, True)
            If (Not entity Is Nothing) Then
                Dim ident = etx.LoadIdentity(Me.Node, Me.ID, Me.IDTerm)
                ' ACL.Remove is given the identity loaded in the line above.
                entity.ACL.Remove(ident)
            End If
            Return Control.None
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("remove-ace", 0, 1, 0, 0)

                Me.RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New RemoveACE(node)
            End Function

        End Class

    End Class

End Namespace
