' Boolean rule term that reports whether the target entity's parent has changed. It reads target
' entity 0 from the entity context directly instead of resolving an entity from the node, so it
' takes no depth option.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

    Friend NotInheritable Class ParentChanged
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim entity As EntityBase = DirectCast(ctx, EntityContext).GetTargetEntity(0)
            ' No target entity gives Nothing.
            If entity Is Nothing Then Return Nothing
            Return entity.HasParentChanged
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("parent-changed", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New ParentChanged(node)
            End Function

        End Class


    End Class

End Namespace
