' Returns the integer id of the entity resolved for this node, or Nothing when the context yields
' no entity; the term is read-only and takes no sub-terms.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class EntityIDTerm
        Inherits IntegerTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetInteger(ctx As Sydatra.Rules.Context) As Integer?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            ' Returning Nothing lets a rule detect a missing entity instead of receiving a zero
            ' id.
            If ent Is Nothing Then Return Nothing
            Return ent.Id
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                     "ent-id",
                     minSubTerms:=0, maxSubTerms:=0
                     )
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityIDTerm(node)
            End Function
        End Class

    End Class
End Namespace
