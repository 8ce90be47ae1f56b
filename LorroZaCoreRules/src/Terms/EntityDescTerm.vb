' Reads and writes the description of the entity resolved for this node; the "ent-desc" and
' "parent-desc" keywords both build this same term.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class EntityDescTerm
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Sub AssignTo(ctx As Sydatra.Rules.Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            ' A missing entity turns the assignment into a no-op.
            If ent Is Nothing Then Return
            ' Unlike the name term, a blank or Nothing value is stored as given, so assigning an
            ' empty term clears the description.
            ent.Description = that.GetString(ctx)
        End Sub

        Public Overrides Function GetString(ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            If ent Is Nothing Then Return Nothing
            Return ent.Description
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                     New String() {
                     "ent-desc",
                     "parent-desc"
                     },
                     minSubTerms:=0, maxSubTerms:=0
                     )
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityDescTerm(node)
            End Function
        End Class

    End Class
End Namespace
