' Reads and writes a single-select list column whose stored value is one integer item Id,
' resolving the column, item and data layer through the entity context on each call. Read as a
' Boolean, it tells whether a named item is the selected one, or whether any item is selected when
' none is named. When assigned to, it selects or deselects a named item from a Boolean value. With
' no item named, it selects the item given by a string, or clears the column when that string is
' blank.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class SingleSelectedTerm
        Inherits BooleanTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly ItemID As String
        Private ReadOnly ItemTerm As Term
        Private ReadOnly OldValue As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of SingleSelectListColumn)()

            ItemTerm = node.GetTerm("item", False)
            If ItemTerm Is Nothing Then ItemID = node.GetItemID()

            OldValue = node.UseOldValue
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadSingleSelectColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            ' Without a data layer for the column, the assignment is skipped with no error.
            If dal Is Nothing Then Return

            Dim selectedID = etx.GetItemID(Node, ItemID, ItemTerm)
            ' Only a Nothing item identifier leads to SelectItem; any other value, even empty,
            ' goes to ChangeState.
            If selectedID IsNot Nothing Then
                ChangeState(etx, dal, col, selectedID, that.GetBoolean(etx))
                Return
            End If

            SelectItem(etx, dal, col, that.GetString(etx))
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadSingleSelectColumn(Node, ID, IDTerm)

            Dim dal = etx.GetDAL(Node, col)
            ' A missing data layer or an empty column gives False rather than Nothing, so this
            ' term never reports an unknown result.
            If dal Is Nothing Then Return False

            Dim value = dal.GetObject(col, OldValue)
            If value Is Nothing Then Return False

            Dim selectedID = etx.GetItemID(Node, ItemID, ItemTerm)
            ' Unlike the multi-select term, only Nothing (not a blank string) means "any item",
            ' and with a stored value that gives True.
            If selectedID Is Nothing Then Return True

            ' For example, a stored value of 12 and an item that resolves to Id 12 gives True; an
            ' item that resolves to Id 15 gives False.
            Return CType(value, Integer) = etx.LoadListItem(Node, col, selectedID).Id
        End Function

        Private Sub ChangeState(etx As EntityContext,
                                dal As ExtensionDAL,
                                col As ListColumn,
                                selectedID As String,
                                state As Boolean?)
            ' True replaces any current selection with this item. False or Nothing clears the
            ' column only when it holds this item.
            If state.HasValue AndAlso state.Value Then
                dal.SetObject(col, etx.LoadListItem(Node, col, selectedID).Id)
            Else
                Dim current = dal.GetObject(col, False)
                ' An empty column is set to Nothing again, while a column holding a different item
                ' keeps that item.
                If current Is Nothing OrElse CType(current, Integer) = etx.LoadListItem(Node, col, selectedID).Id Then
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        Private Sub SelectItem(etx As EntityContext, dal As ExtensionDAL, col As ListColumn, selectedID As String)
            ' The string names a single item and is not split, so "a,b" is passed to LoadListItem
            ' as one identifier.
            If Not String.IsNullOrWhiteSpace(selectedID) Then
                dal.SetObject(col, etx.LoadListItem(Node, col, selectedID).Id)
            Else
                ' A blank or Nothing string clears the selection.
                dal.SetObject(col, Nothing)
            End If
        End Sub


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ssl", 0, 3)

                RegisterStringTerm("id")
                RegisterStringTerm("item")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New SingleSelectedTerm(node)
            End Function
        End Class
    End Class

End Namespace
