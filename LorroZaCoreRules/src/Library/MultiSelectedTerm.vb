' Reads and writes the selection of a multi-select list column, which the extension data layer
' stores as a list of integer item Ids. Read as a Boolean, it tells whether one named item is
' selected, or whether anything is selected when no item is named. When assigned to, it either
' toggles a named item from a Boolean or, with no item named, sets the selection from a
' comma-separated string of item identifiers. The column, item and data layer are resolved through
' the entity context on each call.
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class MultiSelectedTerm
        Inherits BooleanTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly ItemID As String
        Private ReadOnly ItemTerm As Term
        ''' <summary>
        ''' Read from the node's "merge" setting. When False, SelectItems discards the current ids
        ''' before adding the new ones.
        ''' </summary>
        Private ReadOnly Merge As Boolean
        ''' <summary>
        ''' Only the read path uses this flag; both write paths fetch the stored value with False.
        ''' </summary>
        Private ReadOnly OldValue As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of MultiSelectListColumn)()

            ItemTerm = node.GetTerm("item", False)
            If ItemTerm Is Nothing Then ItemID = node.GetItemID()

            Merge = node.GetBoolean("merge", True)
            OldValue = node.UseOldValue
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadMultiSelectColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            ' Without a data layer for the column there is nothing to write to, so the assignment
            ' does nothing.
            If dal Is Nothing Then Return

            Dim selectedID = etx.GetItemID(Node, ItemID, ItemTerm)
            ' Only Nothing selects the string path; an empty item identifier still goes to
            ' ChangeState.
            If selectedID IsNot Nothing Then
                ChangeState(etx, dal, col, selectedID, that.GetBoolean(etx))
                Return
            End If

            SelectItems(etx, dal, col, that.GetString(etx))
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim etx As EntityContext = ctx
            Dim col = etx.LoadMultiSelectColumn(Node, ID, IDTerm)

            Dim dal = etx.GetDAL(Node, col)
            ' A missing data layer or stored value gives Nothing (unknown) here, whereas
            ' SingleSelectedTerm returns False.
            If dal Is Nothing Then Return Nothing

            Dim value = dal.GetObject(col, OldValue)
            If value Is Nothing Then Return Nothing

            Dim ids = CType(value, IList(Of Integer))
            Dim selectedID = etx.GetItemID(Node, ItemID, ItemTerm)
            ' With no item named, the term means "anything selected": an empty id list gives False
            ' and a non-empty one gives True.
            If String.IsNullOrWhiteSpace(selectedID) Then Return ids.Count > 0

            Dim item = etx.LoadListItem(Node, col, selectedID)
            Return ids.Contains(item.Id)
        End Function

        Private Sub ChangeState(etx As EntityContext,
                                dal As ExtensionDAL,
                                col As ListColumn,
                                selectedID As String,
                                state As Boolean?)
            Dim ids = CType(dal.GetObject(col, False), IList(Of Integer))
            ' A column with no stored value starts from an empty list.
            If ids Is Nothing Then ids = New List(Of Integer)()
            Dim item = etx.LoadListItem(Node, col, selectedID)

            ' Nothing is treated like False, so an unknown assignment removes the item. For
            ' example, ids {3, 7} with item 7 and state False become {3}. SetObject runs only when
            ' the list actually changes.
            If state.HasValue AndAlso state.Value Then
                If Not ids.Contains(item.Id) Then
                    ids.Add(item.Id)
                    dal.SetObject(col, ids)
                End If
            ElseIf ids.Remove(item.Id) Then
                dal.SetObject(col, ids)
            End If
        End Sub

        Private Sub SelectItems(etx As EntityContext, dal As ExtensionDAL, col As ListColumn, itemIDs As String)
            ' A blank string clears the column outright, whatever Merge says.
            If String.IsNullOrWhiteSpace(itemIDs) Then
                dal.SetObject(col, Nothing)
                Return
            End If

            Dim ids = CType(dal.GetObject(col, False), IList(Of Integer))
            If ids Is Nothing Then ids = New List(Of Integer)()
            ' Example: the stored list is {3} and the input resolves to Ids 5 then 3. With Merge
            ' the result is {3, 5}; without it the result is {5, 3}.
            If Not Merge Then ids.Clear()

            For Each selectedID In itemIDs.Splitter(","c)
                Dim item = etx.LoadListItem(Node, col, selectedID)
                ' Each Id is stored once, even when the input names an item twice.
                If Not ids.Contains(item.Id) Then ids.Add(item.Id)
            Next

            ' Unlike ChangeState, this writes the list back even when nothing in it changed.
            dal.SetObject(col, ids)
        End Sub

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-msl", 0, 3)

                RegisterStringTerm("id")
                RegisterStringTerm("item")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New MultiSelectedTerm(node)
            End Function
        End Class
    End Class

End Namespace
