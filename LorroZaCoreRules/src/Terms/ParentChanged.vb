' Reports whether the first target entity in the rule's entity context has a changed parent.
Imports Sydatra.Rules.Internals

Namespace Terms
    ''' <summary>
    ''' Boolean term indicating whether the parent of the targeted entity has changed.
    ''' </summary>
    Friend NotInheritable Class ParentChanged
        Inherits BooleanTerm

#Region " Factory "

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("parent-changed", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ParentChanged(node)
            End Function

        End Class

#End Region

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetBoolean(ctx As Sydatra.Rules.Context) As Boolean?
            Dim ent = DirectCast(ctx, EntityContext).GetTargetEntity(0)
            ' Nothing rather than False, so a missing entity stays distinct from an unchanged
            ' parent.
            If ent Is Nothing Then Return Nothing

            Return ent.HasParentChanged
        End Function

    End Class

End Namespace
