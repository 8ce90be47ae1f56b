' Boolean term that answers whether a list contains at least one of the values given as sub-terms.
' The list is looked up by its id term or by the node's own ID.
Imports Sydatra.Rules.Internals

Namespace Library
    Friend NotInheritable Class ListContains
        Inherits BooleanTerm

#Region " Local Members "

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

#End Region

#Region " Constructor "

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            ' ID comes from the node only when there is no id term; otherwise it stays Nothing and
            ' the list is resolved from IDTerm at evaluation time.
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID
        End Sub

#End Region

#Region " Base Overrides "

        Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
            Dim list As IListTerm = ctx.Lists.GetList(MyBase.Node, Me.ID, Me.IDTerm)
            ' When an id term is present, one leading sub-term is skipped and not tested as a
            ' value.
            Dim offset As Integer = If(Me.IDTerm Is Nothing, 0, 1)
            For Each item In MyBase.Node.SubTerms.Skip(offset)
                ' Stops at the first match; with no value sub-terms the loop never runs and the
                ' result is False. For the list [True], the values False and True give True.
                If list.Contains(ctx, item) Then Return True
            Next
            Return False
        End Function

#End Region

#Region " Nested Classes "

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("list-contains", 1, Int32.MaxValue)
                MyBase.RegisterStringTerm("id", 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New ListContains(node)
            End Function

        End Class

#End Region

    End Class

End Namespace
