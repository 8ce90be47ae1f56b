' Tells a rule whether the entity resolved for this node has Active status; the term is read-only
' and takes no sub-terms.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class EntityActiveTerm
        Inherits BooleanTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetBoolean(ctx As Sydatra.Rules.Context) As Boolean?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            ' With no entity the result is Nothing, not False, so a rule can tell an unknown
            ' status from an inactive one.
            If ent Is Nothing Then Return Nothing

            Return ent.Status = EntityStatus.Active
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(
                "ent-active",
                minSubTerms:=0, maxSubTerms:=0
            )
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityActiveTerm(node)
            End Function
        End Class

    End Class
End Namespace
