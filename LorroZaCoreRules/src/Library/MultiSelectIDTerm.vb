' Joins the CustomIds of the multi-select items returned by the inherited GetItems into one
' string, separated by a comma and a space.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class MultiSelectIDTerm
        Inherits MultiSelectStringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim items = GetItems(ctx)
            ' Items with a blank CustomId are dropped before the join, so three items with ids
            ' "a", blank and "c" give "a, c".
            Dim id = String.Join(", ", items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.CustomId)).Select(Function(item) item.CustomId))
            ' When no id survives, String.Join returns an empty string, and that is turned into
            ' Nothing so callers see no value rather than an empty one.
            Return If(String.IsNullOrWhiteSpace(id), Nothing, id)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-msl-id", 0, 3)

                ' "id" and "item" are the names that the base class constructor looks up as
                ' sub-terms.
                RegisterStringTerm("id")
                RegisterStringTerm("item")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New MultiSelectIDTerm(node)
            End Function
        End Class
    End Class

End Namespace
