' Returns the CustomId of the resolved entity's type, the same key IsEntTypeTerm compares against;
' EntityTypeName returns the type's Name instead.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class EntityTypeTerm
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            ' A missing entity yields Nothing rather than an empty string, so a rule can tell a
            ' missing entity from a type whose id is empty.
            If ent Is Nothing Then Return Nothing
            Return ent.Type.CustomId
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                     New String() {
                     "ent-type",
                     "parent-type"
                     },
                     minSubTerms:=0, maxSubTerms:=0
                     )
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityTypeTerm(node)
            End Function
        End Class

    End Class
End Namespace
