' Boolean rule term that reports whether the chosen entity's name differs from its previous name,
' optionally ignoring case as the rule node specifies.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

    Friend NotInheritable Class EntityNameChanged
        Inherits BooleanTerm

        Private ReadOnly IgnoreCase As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IgnoreCase = node.IgnoreCase
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim entity As EntityBase = DirectCast(ctx, EntityContext).GetEntity(MyBase.Node)
            If entity Is Nothing Then Return Nothing
            If Not Me.IgnoreCase Then
                ' Uses an ordinal comparison, under which two Nothing names count as equal and
                ' give False. Example: "Alpha" against "alpha" gives True here but False on the
                ' ignore-case branch.
                Return Not String.Equals(entity.Name, entity.PreviousName)
            Else
                Return Not String.Equals(entity.Name, entity.PreviousName, StringComparison.OrdinalIgnoreCase)
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-name-changed", 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New EntityNameChanged(node)
            End Function


        End Class

    End Class

End Namespace
