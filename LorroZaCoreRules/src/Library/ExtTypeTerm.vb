' String rule term that returns the custom id of an extension column's data type. The column is
' named either by a fixed id resolved from the node at construction or by an "id" sub-term
' evaluated on each call. The entity context loads the column from whichever of the two is set.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

    ''' <summary>
    ''' Returns the Extension data type; eg "string", "number", "user" etc
    ''' </summary>
    Friend NotInheritable Class ExtTypeTerm
        Inherits StringTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID(Of ExtensionColumn)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim column = DirectCast(ctx, EntityContext).LoadExtensionColumn(MyBase.Node, Me.ID, Me.IDTerm)
            ' Entity selection plays no part here; only the column definition is read.
            Return column.ColumnType.CustomId
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-type", 0, 1)
                RegisterStringTerm("id")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New ExtTypeTerm(node)
            End Function

        End Class

    End Class

End Namespace
