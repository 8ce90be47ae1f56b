' Returns the name of an extension column. The column is loaded through the entity context, using
' either a fixed identifier read from the node at construction or an "id" sub-term.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class ExtLabelTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            IDTerm = node.GetTerm("id", False)
            ' ID is read only when no "id" sub-term exists. Both the fixed value and the sub-term
            ' are handed to LoadExtensionColumn, which resolves whichever one applies.
            If IDTerm Is Nothing Then ID = node.GetID(Of ExtensionColumn)()
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            ' The label is the column's Name as loaded, with no further formatting.
            Return col.Name
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-label", 0, 1)

                RegisterStringTerm("id")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ExtLabelTerm(node)
            End Function
        End Class
    End Class

End Namespace
