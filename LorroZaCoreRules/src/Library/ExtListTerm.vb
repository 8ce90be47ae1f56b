' Yields the CustomId of the entity context's current list extension, or Nothing when there is
' none; the term takes no sub-terms.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class ExtListTerm
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim ext = etx.GetListExtension()
            ' The null-conditional turns a missing list extension into Nothing, so no exception is
            ' raised.
            Return ext?.CustomId
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-list", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ExtListTerm(node)
            End Function
        End Class
    End Class

End Namespace
