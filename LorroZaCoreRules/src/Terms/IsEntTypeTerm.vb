' Tests whether the resolved entity's type CustomId equals a target id, ignoring case. The target
' is either fixed from the node's id when the term is built or, when a sub-term is given,
' evaluated on each read.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class IsEntTypeTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            If node.SubTerms.Count > 0 Then
                TargetTerm = node.SubTerms(0)
            Else
                TargetID = node.GetID
            End If
        End Sub

        Public Overrides Function GetBoolean(ctx As Sydatra.Rules.Context) As Boolean?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim ent = etx.GetEntity(Node, True)

            If ent Is Nothing Then Return Nothing
            Dim target = TargetID

            If TargetTerm IsNot Nothing Then
                target = TargetTerm.GetString(ctx)
                ' An empty computed target gives False, while a missing entity above gives
                ' Nothing.
                If String.IsNullOrWhiteSpace(target) Then Return False
            End If

            ' Ordinal and case-insensitive: type "Invoice" against target "INVOICE" is True, but
            ' against "Invoices" it is False.
            Return String.Equals(ent.Type.CustomId, target, StringComparison.OrdinalIgnoreCase)
        End Function


        Private ReadOnly TargetID As String
        Private ReadOnly TargetTerm As Term

        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                     "is-ent-type",
                     minSubTerms:=0, maxSubTerms:=1
                     )
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsEntTypeTerm(node)
            End Function
        End Class

    End Class
End Namespace
