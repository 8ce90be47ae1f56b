' Reads and writes the name of the entity resolved for this node under "ent-name" or
' "parent-name". When the node asks for the old value, reads prefer the name the entity had before
' its current change.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class EntityNameTerm
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' Captured once when the term is built; every evaluation of this term uses the same
            ' choice.
            OldValue = node.UseOldValue
        End Sub

        Public Overrides Sub AssignTo(ctx As Sydatra.Rules.Context, that As Term)
            If OldValue Then MyBase.AssignTo(ctx, that)

            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            If ent Is Nothing Then Return

            Dim value = that.GetString(ctx)
            ' A blank or whitespace value is ignored, so a rule cannot clear a name.
            If String.IsNullOrWhiteSpace(value) Then Return

            ent.Name = value
        End Sub

        Public Overrides Function GetString(ctx As Sydatra.Rules.Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            If ent Is Nothing Then Return Nothing

            ' PreviousName falls back to Name when it is Nothing; for example, an entity whose
            ' PreviousName is Nothing and whose Name is "Acme" reads as "Acme".
            If OldValue Then Return If(ent.PreviousName, ent.Name)

            Return ent.Name
        End Function


        Private ReadOnly OldValue As Boolean


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(
                     New String() {
                     "ent-name",
                     "parent-name"
                     },
                     minSubTerms:=0, maxSubTerms:=0
                     )
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityNameTerm(node)
            End Function
        End Class

    End Class
End Namespace
