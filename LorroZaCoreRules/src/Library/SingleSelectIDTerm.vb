' Returns the CustomId of the single-select item that the inherited GetItem resolves, or Nothing
' when there is no item or its CustomId is blank.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class SingleSelectIDTerm
        Inherits SingleSelectStringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim item = GetItem(ctx)
            ' The null-conditional makes a missing item look like a blank id, so both cases give
            ' Nothing. item.CustomId is dereferenced only when the item exists.
            Return If(String.IsNullOrWhiteSpace(item?.CustomId), Nothing, item.CustomId)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ssl-id", 0, 3)

                ' These names match the sub-terms used by the other list terms; "id" locates the
                ' column and "item" the item.
                RegisterStringTerm("id")
                RegisterStringTerm("item")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New SingleSelectIDTerm(node)
            End Function
        End Class
    End Class

End Namespace
