' Integer term that resolves a list from its id term or the node's own ID on every evaluation and
' returns how many items it holds, so an empty list gives 0.
Imports Sydatra.Rules.Internals

Namespace Library
    Friend NotInheritable Class ListCount
        Inherits IntegerTerm

#Region " Local Members "

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

#End Region

#Region " Constructor "

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID
        End Sub

#End Region

#Region " Base Overrides "

        Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
            ' The list is looked up again on each call, so the count reflects additions and
            ' removals made since the term was built.
            Dim list As IListTerm = ctx.Lists.GetList(MyBase.Node, Me.ID, Me.IDTerm)
            Return list.Count
        End Function

#End Region

#Region " Nested Classes "

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("list-count", 0, 1)
                MyBase.RegisterStringTerm("id")
                MyBase.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New ListCount(node)
            End Function

        End Class

#End Region

    End Class

End Namespace
