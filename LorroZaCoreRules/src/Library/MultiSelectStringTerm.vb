' Shared base for the multi-select string terms. At construction it records how to find the list
' column and the item (a fixed value or a sub-term for each) and whether old values are wanted.
' GetItems resolves these through the entity context on each evaluation, and subclasses only
' format the list it returns.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend MustInherit Class MultiSelectStringTerm
        Inherits StringTerm

        Protected ReadOnly ID As String
        Protected ReadOnly IDTerm As Term
        Protected ReadOnly ItemID As String
        Protected ReadOnly ItemTerm As Term
        Protected ReadOnly OldValue As Boolean


        Protected Sub New(node As TreeNode)
            MyBase.New(node)

            IDTerm = node.GetTerm("id", False)
            ' Each pair is either/or: the fixed identifier is read from the node only when the
            ' matching sub-term is absent.
            If IDTerm Is Nothing Then ID = node.GetID(Of MultiSelectListColumn)()

            ItemTerm = node.GetTerm("item", False)
            If ItemTerm Is Nothing Then ItemID = node.GetItemID()

            OldValue = node.UseOldValue
        End Sub

        Protected Function GetItems(ctx As Context) As List(Of SelectionListItem)
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadMultiSelectColumn(Node, ID, IDTerm)
            ' The column, the resolved item identifier and OldValue all go to LoadListItems, which
            ' produces the list the subclasses join.
            Dim selectedID = etx.GetItemID(Node, ItemID, ItemTerm)

            Return etx.LoadListItems(Node, col, selectedID, OldValue)
        End Function
    End Class

End Namespace
