' Joins the Labels of the multi-select items returned by the inherited GetItems into one string,
' separated by a comma and a space.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class MultiSelectLabelTerm
        Inherits MultiSelectStringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim items = GetItems(ctx)
            ' Blank labels are skipped, so labels "Red", blank and "Blue" give "Red, Blue" and the
            ' output has no empty entries.
            Dim label = String.Join(", ", items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.Label)).Select(Function(item) item.Label))
            ' Items that all have blank labels, or an empty item list, give an empty joined
            ' string; Nothing is returned instead.
            If String.IsNullOrWhiteSpace(label) Then Return Nothing
            Return label
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-msl-label", 0, 3)

                ' These names match the sub-terms that MultiSelectStringTerm's constructor looks
                ' up.
                RegisterStringTerm("id")
                RegisterStringTerm("item")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New MultiSelectLabelTerm(node)
            End Function
        End Class
    End Class

End Namespace
