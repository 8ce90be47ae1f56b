' Holds a mutable list of Boolean values and exposes it both as a list (IListTerm) and as a
' Boolean term whose value is the item currently being iterated. The constructor fills the list
' once through InitList, from explicit item terms, a delimited string, or a list already stored in
' the context, and a context list is registered in the context under its ID. Iterate walks a
' sorted or reversed copy and sets ItemValue for each step. It restores the previous value
' afterwards through ValueStack, so nested loops over the same list keep their own current item.
' The typed item getters turn a stored Boolean into 1 or 0 for numeric types and refuse dates.
Imports Sydatra.Rules.Internals

Namespace Library
    Friend NotInheritable Class BooleanList
        Inherits BooleanTerm
        Implements IListTerm

#Region " Local Members "

        Private ReadOnly ID As String
        Private ReadOnly List As List(Of Boolean)
        ''' <summary>
        ''' Current item during Iterate and the value GetBooleanValue returns; it stays Nothing
        ''' until an iteration begins and is set back to its earlier value when one ends.
        ''' </summary>
        Private ItemValue As Boolean?
        ''' <summary>
        ''' Saves ItemValue when each Iterate starts, so a nested iteration over this same list can
        ''' restore the outer loop's current item.
        ''' </summary>
        Private ReadOnly ValueStack As Stack(Of Boolean?) = New Stack(Of Boolean?)
        Private _DataType As DataType
        Private _IsContext As Boolean

#End Region

#Region " Properties "

        Friend ReadOnly Property Count As Integer Implements IListTerm.Count
            Get
                Return Me.List.Count
            End Get
        End Property

        Friend ReadOnly Property DataType As DataType Implements IListTerm.DataType
            Get
                Return Me._DataType
            End Get
        End Property

        Friend ReadOnly Property IsContext As Boolean Implements IListTerm.IsContext
            Get
                Return Me._IsContext
            End Get
        End Property

#End Region

#Region " Constructors "

        Friend Sub New(ByVal ctx As Context, ByVal node As TreeNode, ByVal id As String, ByVal dataType As DataType, ByVal isContext As Boolean)
            MyBase.New(node)
            Me.ID = id
            Me._DataType = dataType
            Me._IsContext = isContext
            ' Runs last because InitList reads ID and IsContext, which must already be assigned.
            Me.List = Me.InitList(ctx)
        End Sub

#End Region

#Region " Base Overrides "

        Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
            ' Outside Iterate this is Nothing or the value an enclosing iteration left, not a
            ' summary of the list.
            Return Me.ItemValue
        End Function

#End Region

#Region " IListTerm "

        Friend Sub Add(ByVal ctx As Context, ByVal that As Term) Implements IListTerm.Add
            Dim value As Boolean? = that.GetBoolean(ctx)
            ' A term that evaluates to Nothing is ignored rather than stored, since the list holds
            ' non-nullable Booleans.
            If value.HasValue Then Me.List.Add(value.Value)
        End Sub

        Friend Sub Append(ByVal dsv As String, ByVal sep As String) Implements IListTerm.Append
            ' Split parses lazily, so tokens before an unparsable one are already added when the
            ' RuleException is raised.
            For Each value In Me.Split(dsv, sep)
                Me.List.Add(value)
            Next
        End Sub

        Friend Sub Clear() Implements IListTerm.Clear
            Me.List.Clear()
        End Sub

        Friend Function Contains(ByVal ctx As Context, ByVal that As Term) As Boolean Implements IListTerm.Contains
            Dim value As Boolean? = that.GetBoolean(ctx)
            ' An empty value can never be a member, so it answers False without searching.
            If Not value.HasValue Then Return False
            Return Me.List.Contains(value.Value)
        End Function

        Friend Function IndexOf(ByVal ctx As Context, ByVal that As Term, ByVal last As Boolean) As Integer Implements IListTerm.IndexOf
            Dim value As Boolean? = that.GetBoolean(ctx)
            ' Nothing gives -1, the same answer as a value not found. For [True, False, True] and
            ' True, the first index is 0 and the last is 2.
            If Not value.HasValue Then Return -1
            If last Then
                Return Me.List.LastIndexOf(value.Value)
            Else
                Return Me.List.IndexOf(value.Value)
            End If
        End Function

        Friend Sub Remove(ByVal ctx As Context, ByVal that As Term) Implements IListTerm.Remove
            Dim value As Boolean? = that.GetBoolean(ctx)
            ' List.Remove drops only the first matching element; later duplicates stay.
            If value.HasValue Then Me.List.Remove(value.Value)
        End Sub

        Friend Sub RemoveAt(ByVal ctx As Context, ByVal index As Integer) Implements IListTerm.RemoveAt
            ' Turns an out-of-range index into a RuleException tied to this node instead of the
            ' framework's range exception.
            Me.CheckIndex(index)
            Me.List.RemoveAt(index)
        End Sub

        Public Sub Reverse() Implements IListTerm.Reverse
            Me.List.Reverse()
        End Sub

        Friend Sub Sort(ByVal order As IterateOrder) Implements IListTerm.Sort
            If order = IterateOrder.Ascending Then
                ' Boolean ordering puts False before True, so ascending gives all False items
                ' first; the descending branch swaps the comparison arguments to invert it.
                Me.List.Sort()
            Else
                Me.List.Sort(Function(a, b) b.CompareTo(a))
            End If
        End Sub

        Friend Sub Undefine(ByVal ctx As Context) Implements IUndefinable.Undefine
            ' Only removes the context entry under ID; the items held by this instance are left as
            ' they are.
            If Me.IsContext Then ctx.Values.Remove(Me.ID)
        End Sub

#End Region

#Region " IListTerm Items "

        Friend Sub AssignItemTo(ByVal ctx As Context, ByVal index As Integer, ByVal that As Term) Implements IListTerm.AssignItemTo
            ' The index is checked before the value is evaluated, so a bad index fails even when
            ' the value would be Nothing; a Nothing value leaves the item unchanged.
            Me.CheckIndex(index)
            Dim value As Boolean? = that.GetBoolean(ctx)
            If value.HasValue Then Me.List(index) = value.Value
        End Sub

        Friend Function CompareItemTo(ByVal ctx As Context, ByVal index As Integer, ByVal that As Term, ByVal ignoreCase As Boolean) As Integer? Implements IListTerm.CompareItemTo
            ' GetBooleanItem checks the index first; an empty other value then gives Nothing
            ' instead of an order. True against False gives 1, and False against True gives -1.
            Dim value As Boolean = Me.GetBooleanItem(ctx, index)
            Dim other As Boolean? = that.GetBoolean(ctx)
            If Not other.HasValue Then Return Nothing
            Return value.CompareTo(other.Value)
        End Function

        Friend Function GetBooleanItem(ByVal ctx As Context, ByVal index As Integer) As Boolean Implements IListTerm.GetBooleanItem
            Me.CheckIndex(index)
            Return Me.List(index)
        End Function

        Friend Function GetDateItem(ByVal ctx As Context, ByVal index As Integer) As Date Implements IListTerm.GetDateItem
            ' There is no Boolean-to-date conversion, so this always fails, without checking the
            ' index.
            Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_BOOL_TO_DATE, Me.Keyword)
        End Function

        Friend Function GetDecimalItem(ByVal ctx As Context, ByVal index As Integer) As Decimal Implements IListTerm.GetDecimalItem
            ' True maps to 1 and False to 0; the Integer and Long getters below follow the same
            ' rule.
            If Me.GetBooleanItem(ctx, index) Then Return 1 Else Return 0
        End Function

        Friend Function GetIntegerItem(ByVal ctx As Context, ByVal index As Integer) As Integer Implements IListTerm.GetIntegerItem
            If Me.GetBooleanItem(ctx, index) Then Return 1 Else Return 0
        End Function

        Friend Function GetLongItem(ByVal ctx As Context, ByVal index As Integer) As Long Implements IListTerm.GetLongItem
            If Me.GetBooleanItem(ctx, index) Then Return 1 Else Return 0
        End Function

        Friend Function GetStringItem(ByVal ctx As Context, ByVal index As Integer) As String Implements IListTerm.GetStringItem
            ' CStr renders the item as "True" or "False".
            Return CStr(Me.GetBooleanItem(ctx, index))
        End Function

        Friend Function GetItemValue(ByVal ctx As Context, ByVal index As Integer) As Object Implements IListTerm.GetItemValue
            Return Me.GetBooleanItem(ctx, index)
        End Function

        Friend Function ItemHasValue(ByVal ctx As Context, ByVal index As Integer) As Boolean Implements IListTerm.ItemHasValue
            ' Stored items are never Nothing, so any in-range index has a value; out of range
            ' answers False here instead of throwing as CheckIndex does.
            Return ((index >= 0) AndAlso (index < Me.List.Count))
        End Function

#End Region

#Region " Private Methods "

        Private Sub CheckIndex(ByVal index As Integer)
            If (index < 0) OrElse (index >= Me.List.Count) Then
                Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_INDEX)
            End If
        End Sub

        Private Function CopyList(ByVal order As IterateOrder?, ByVal reverse As Boolean) As List(Of Boolean)
            ' Works on a copy, so sorting or reversing for one iteration never reorders the stored
            ' list, and changes made to the list inside the loop do not disturb the walk.
            Dim result As List(Of Boolean) = Me.List.ToList
            ' A sort order wins and reverse is then ignored. For [True, True, False], Descending
            ' gives [True, True, False], while reverse alone gives [False, True, True].
            If order.HasValue Then
                If order.Value = IterateOrder.Ascending Then
                    result.Sort()
                Else
                    result.Sort(Function(a, b) b.CompareTo(a))
                End If
            ElseIf reverse Then
                result.Reverse()
            End If
            Return result
        End Function

        Private Function InitList(ByVal ctx As Context) As List(Of Boolean)
            Dim result As New List(Of Boolean)

            ' Initial items are chosen by priority: an "items" term, then a delimited string from
            ' the first sub-term or the node's own value, and only when neither exists, a list
            ' already stored in the context under ID.
            Dim itemsTerm As Term = MyBase.Node.GetTerm("items", False)
            If itemsTerm IsNot Nothing Then
                ' Case 1: List terms are defined as items...
                For Each item In itemsTerm.Node.SubTerms
                    Dim value As Boolean? = item.GetBoolean(ctx)
                    ' Item terms that evaluate to Nothing are skipped, so the list can be shorter
                    ' than the number of items given.
                    If value.HasValue Then result.Add(value.Value)
                Next
            Else
                ' Case 2: A DSV string is defined either as the node's sub-term or as its direct value...
                Dim dsv As String = Nothing
                If MyBase.Node.SubTerms.Count > 0 Then
                    dsv = MyBase.Node.SubTerms(0).GetString(ctx)
                ElseIf MyBase.Node.HasValue Then
                    dsv = MyBase.Node.GetStringValue
                End If
                Dim items As IEnumerable(Of Boolean) = Nothing
                If dsv IsNot Nothing Then
                    ' With the default "," separator, a node value of "true,False" gives [True,
                    ' False]. Boolean.TryParse ignores case, but a token such as "1" raises
                    ' ERR_LIST_INVALID_VALUE.
                    items = Me.Split(dsv, MyBase.Node.GetSeparator(","))
                ElseIf Me.IsContext Then
                    ' If the context holds nothing compatible under ID, items stays Nothing and
                    ' the list starts empty.
                    ctx.Values.TryGetValue(Of IEnumerable(Of Boolean))(Me.ID, items)
                End If
                If items IsNot Nothing Then result.AddRange(items)
            End If

            If Me.IsContext Then ctx.SetObject(Me.ID, result)
            Return result
        End Function

        Friend Iterator Function Iterate(ByVal ctx As Context, ByVal order As IterateOrder?, ByVal reverse As Boolean) As IEnumerable(Of Term) Implements IListTerm.Iterate
            Dim list As List(Of Boolean) = Me.CopyList(order, reverse)
            ' The push runs when enumeration starts, and the Finally runs on completion or early
            ' disposal of the enumerator, so the outer ItemValue comes back even if a consumer
            ' leaves the loop early.
            Me.ValueStack.Push(Me.ItemValue)
            Try
                For Each value In list
                    Me.ItemValue = value
                    ' Yields this same object each time, so a consumer must read the value before
                    ' advancing; terms kept and read later all show only the current ItemValue.
                    Yield Me
                Next
            Finally
                Me.ItemValue = Me.ValueStack.Pop
            End Try
        End Function

        Private Iterator Function Split(ByVal dsv As String, ByVal sep As String) As IEnumerable(Of Boolean)
            ' Each token must parse as a Boolean; the first that does not raises a RuleException
            ' naming it, after earlier tokens have already been yielded.
            For Each value As String In StringExtensions.SplitEx(dsv, sep)
                Dim result As Boolean
                If Boolean.TryParse(value, result) Then
                    Yield result
                Else
                    Throw New RuleException(MyBase.Node, My.Resources.ERR_LIST_INVALID_VALUE, value)
                End If
            Next
        End Function

#End Region

    End Class

End Namespace
