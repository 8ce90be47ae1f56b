' Joins the Values of the multi-select items returned by the inherited GetItems into one string,
' separated by a comma and a space.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class MultiSelectValueTerm
        Inherits MultiSelectStringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim items = GetItems(ctx)
            ' Items with a blank Value are left out, so values "1", blank and "3" give "1, 3".
            Dim label = String.Join(", ", items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.Value)).Select(Function(item) item.Value))
            ' If every value is blank, or the list is empty, the join yields an empty string and
            ' the term returns Nothing instead.
            If String.IsNullOrWhiteSpace(label) Then Return Nothing
            Return label
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-msl-value", 0, 3)

                ' These are the sub-term names that MultiSelectStringTerm's constructor reads.
                RegisterStringTerm("id")
                RegisterStringTerm("item")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New MultiSelectValueTerm(node)
            End Function
        End Class
    End Class

End Namespace
