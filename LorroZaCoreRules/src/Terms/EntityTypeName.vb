' Returns the Name of the resolved entity's type, whereas EntityTypeTerm returns the type's
' CustomId; "ent-type-name" and "parent-type-name" both build this term.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class EntityTypeName
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            ' No entity gives Nothing; this class defines no assignment override of its own.
            If ent Is Nothing Then Return Nothing
            Return ent.Type.Name
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                     New String() {
                     "ent-type-name",
                     "parent-type-name"
                     },
                     minSubTerms:=0, maxSubTerms:=0
                     )
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityTypeName(node)
            End Function
        End Class

    End Class
End Namespace
