' Returns the RowID of the data object that the entity context's data layer holds for the current
' list extension.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class RowIdTerm
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim etx As EntityContext = ctx
            Dim ext = etx.GetListExtension()
            ' With no list extension the term yields 0 rather than Nothing, so it still produces a
            ' number.
            If ext Is Nothing Then Return 0

            ' The data object is looked up through the context's DAL for this extension, and its
            ' RowID is returned as is.
            Dim dao = etx.DAL.GetDAO(ext)
            Return dao.RowID
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("row-id", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New RowIdTerm(node)
            End Function
        End Class
    End Class

End Namespace
