' Returns the Label of the single-select item that the inherited GetItem resolves, or Nothing when
' there is no item or the label is blank.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class SingleSelectLabelTerm
        Inherits SingleSelectStringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim item = GetItem(ctx)
            ' A missing item makes item?.Label Nothing, which IsNullOrWhiteSpace treats as blank,
            ' so item.Label is read only when the item exists and has text.
            Return If(String.IsNullOrWhiteSpace(item?.Label), Nothing, item.Label)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ssl-label", 0, 3)

                ' These are the same sub-term names that the multi-select and single-select terms
                ' use to locate the column and the item.
                RegisterStringTerm("id")
                RegisterStringTerm("item")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New SingleSelectLabelTerm(node)
            End Function
        End Class
    End Class

End Namespace
