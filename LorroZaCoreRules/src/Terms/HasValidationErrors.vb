' Reports whether the current entity context has recorded validation errors. It reads the flag
' straight from the context and resolves no entity, so it still gives an answer where the entity
' terms return Nothing.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class HasValidationErrors
        Inherits BooleanTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetBoolean(ctx As Sydatra.Rules.Context) As Boolean?
            Dim etx = DirectCast(ctx, EntityContext)

            Return etx.HasValidationErrors
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(
                "has-validation-errors",
                minSubTerms:=0, maxSubTerms:=0
            )
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New HasValidationErrors(node)
            End Function
        End Class

    End Class
End Namespace
