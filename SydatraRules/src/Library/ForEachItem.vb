' Runs the node's block once for each item of a named list, with the items optionally sorted and
' reversed.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class ForEachItem
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term
    Private ReadOnly Order As IterateOrder?
    Private ReadOnly Reverse As Boolean

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      ' When an "id" term is present, the list name is resolved from it at run time and ID stays
      ' Nothing. Otherwise the fixed ID from the node is used.
      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then Me.ID = node.GetID
      ' Order is left Nothing unless "sort" is true, and that Nothing is passed on to Iterate as
      ' it is.
      If node.GetBoolean("sort", False) Then
        Me.Order = node.GetEnum(Of IterateOrder)("order", IterateOrder.Ascending)
      End If
      Me.Reverse = node.GetBoolean("reverse", False)
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim list As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)

      For Each term As Term In list.Iterate(ctx, Me.Order, Me.Reverse)
        Dim r As Control = ctx.ExecuteBlock(Me.Node)

        ' Any result other than Continue ends the loop early, and that result goes through
        ' ConsumeBreak before it is returned.
        If r <> Control.Continue Then Return ConsumeBreak(r)
      Next term

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("for-each-item", 0, 1, 1, Integer.MaxValue)

        Me.RegisterStringTerm("id")
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ForEachItem(node)
      End Function 'Create

    End Class

  End Class 'ForEachItem

End Namespace
