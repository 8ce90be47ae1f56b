' Holds a list of integers for the rule engine, built from child terms, from a delimited string,
' or from a value already stored in the context under its ID. Methods that take a term convert it
' with GetInteger and quietly skip null results, while index-based methods go through CheckIndex
' and throw a RuleException when the index is out of range. Iterate walks a sorted or reversed
' copy and yields this same object with ItemValue set to each element, so GetIntegerValue reports
' the current item. When IsContext is set, InitList stores the list in the context under ID and
' Undefine removes it.
Imports Sydatra.Rules.Internals

Namespace Library

Friend NotInheritable Class IntegerList
    Inherits IntegerTerm
    Implements IListTerm

    Private ReadOnly ID As String
    Private ReadOnly List As List(Of Integer)
    ''' <summary>
    ''' The element currently being visited by Iterate; it starts as Nothing and is restored once
    ''' each iteration ends.
    ''' </summary>
    Private ItemValue As Integer?
    ''' <summary>
    ''' Saves the outer ItemValue when Iterate is nested over this same list, so an inner loop hands
    ''' back the outer loop's current item when it finishes.
    ''' </summary>
    Private ReadOnly ValueStack As New Stack(Of Integer?)
    Private _DataType As DataType
    Private _IsContext As Boolean

    Friend ReadOnly Property Count As Integer Implements IListTerm.Count
        Get
            Return List.Count
        End Get
    End Property

    Friend ReadOnly Property DataType As DataType Implements IListTerm.DataType
        Get
            Return _DataType
        End Get
    End Property

    Friend ReadOnly Property IsContext As Boolean Implements IListTerm.IsContext
        Get
            Return _IsContext
        End Get
    End Property

    Friend Sub New(ByVal ctx As Context,
                   ByVal node As TreeNode,
                   ByVal id As String,
                   ByVal dataType As DataType,
                   ByVal isContext As Boolean)
        MyBase.New(node)
        Me.ID = id
        Me._DataType = dataType
        Me._IsContext = isContext
        ' InitList reads Node, ID and IsContext, so it must run after the base constructor and the
        ' field assignments above.
        Me.List = Me.InitList(ctx)
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
        Return Me.ItemValue
    End Function

    Friend Sub Add(ByVal ctx As Context, ByVal that As Term) Implements IListTerm.Add
        Dim value = that.GetInteger(ctx)
        If value IsNot Nothing Then
            Me.List.Add(value.Value)
        End If
    End Sub

    ''' <summary>
    ''' Split parses lazily, so with "1,x" and "," the value 1 is already added before the
    ''' RuleException for "x" is thrown.
    ''' </summary>
    Friend Sub Append(ByVal dsv As String, ByVal sep As String) Implements IListTerm.Append
        For Each value In Me.Split(dsv, sep)
            Me.List.Add(value)
        Next value
    End Sub

    Friend Sub Clear() Implements IListTerm.Clear
        Me.List.Clear()
    End Sub

    Friend Function [Contains](ByVal ctx As Context, ByVal that As Term) As Boolean Implements IListTerm.Contains
        Dim value = that.GetInteger(ctx)
        If value Is Nothing Then
            Return False
        End If

        Return Me.List.Contains(value.Value)
    End Function

    ''' <summary>
    ''' Returns -1 both when the term has no integer value and when the value is not in the list.
    ''' </summary>
    Friend Function IndexOf(ByVal ctx As Context, ByVal that As Term, ByVal last As Boolean) As Integer Implements IListTerm.IndexOf
        Dim value = that.GetInteger(ctx)
        If value Is Nothing Then
            Return -1
        End If

        If last Then
            Return Me.List.LastIndexOf(value.Value)
        End If

        Return Me.List.IndexOf(value.Value)
    End Function

    Friend Sub Remove(ByVal ctx As Context, ByVal that As Term) Implements IListTerm.Remove
        Dim value = that.GetInteger(ctx)
        If value IsNot Nothing Then
            ' List.Remove drops only the first matching occurrence and does nothing if the value
            ' is absent.
            Me.List.Remove(value.Value)
        End If
    End Sub

    Friend Sub RemoveAt(ByVal ctx As Context, ByVal index As Integer) Implements IListTerm.RemoveAt
        Me.CheckIndex(index)
        Me.List.RemoveAt(index)
    End Sub

    Public Sub Reverse() Implements IListTerm.Reverse
        Me.List.Reverse()
    End Sub

    Friend Sub Sort(ByVal order As IterateOrder) Implements IListTerm.Sort
        If order = IterateOrder.Ascending Then
            Me.List.Sort()
        Else
            ' Swapping the arguments reverses the comparison, so [1,3,2] becomes [3,2,1].
            Me.List.Sort(Function(value1 As Integer, value2 As Integer) value2.CompareTo(value1))
        End If
    End Sub

    ''' <summary>
    ''' Only the context entry is removed; the list's own contents are left unchanged.
    ''' </summary>
    Friend Sub Undefine(ByVal ctx As Context) Implements IUndefinable.Undefine
        If Me.IsContext Then
            ctx.Values.Remove(ID)
        End If
    End Sub

    Friend Sub AssignItemTo(ByVal ctx As Context, ByVal index As Integer, ByVal that As Term) Implements IListTerm.AssignItemTo
        Me.CheckIndex(index)
        Dim value = that.GetInteger(ctx)
        If value IsNot Nothing Then
            Me.List(index) = value.Value
        End If
    End Sub

    Friend Function CompareItemTo(ByVal ctx As Context, ByVal index As Integer, ByVal that As Term, ByVal ignoreCase As Boolean) As Integer? Implements IListTerm.CompareItemTo
        ' The index is checked here first, so a bad index throws even when the other term has no
        ' value.
        Dim value1 = Me.GetIntegerItem(ctx, index)
        Dim value2 = that.GetInteger(ctx)
        If value2 Is Nothing Then
            Return Nothing
        End If

        ' Comparing item 5 with 7 gives a negative result; ignoreCase does not apply to integers.
        Return value1.CompareTo(value2.Value)
    End Function

    Friend Function GetBooleanItem(ByVal ctx As Context, ByVal index As Integer) As Boolean Implements IListTerm.GetBooleanItem
        ' Any nonzero item reads as True.
        Return Me.GetIntegerItem(ctx, index) <> 0
    End Function

    Friend Function GetDateItem(ByVal ctx As Context, ByVal index As Integer) As DateTime Implements IListTerm.GetDateItem
        ' Integers have no date conversion, so this always throws.
        Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_INT32_TO_DATE, Me.Keyword)
    End Function

    Friend Function GetDecimalItem(ByVal ctx As Context, ByVal index As Integer) As Decimal Implements IListTerm.GetDecimalItem
        Return CDec(Me.GetIntegerItem(ctx, index))
    End Function

    Friend Function GetIntegerItem(ByVal ctx As Context, ByVal index As Integer) As Integer Implements IListTerm.GetIntegerItem
        Me.CheckIndex(index)
        Return Me.List(index)
    End Function

    Friend Function GetLongItem(ByVal ctx As Context, ByVal index As Integer) As Long Implements IListTerm.GetLongItem
        Return Me.GetIntegerItem(ctx, index)
    End Function

    Friend Function GetStringItem(ByVal ctx As Context, ByVal index As Integer) As String Implements IListTerm.GetStringItem
        Return CStr(Me.GetIntegerItem(ctx, index))
    End Function

    Friend Function GetItemValue(ByVal ctx As Context, ByVal index As Integer) As Object Implements IListTerm.GetItemValue
        Return Me.GetIntegerItem(ctx, index)
    End Function

    Friend Function ItemHasValue(ByVal ctx As Context, ByVal index As Integer) As Boolean Implements IListTerm.ItemHasValue
        ' Elements cannot be null, so every in-range index counts as having a value and no error
        ' is thrown for others.
        Return (index >= 0) AndAlso (index < Me.List.Count)
    End Function

    Private Sub CheckIndex(ByVal index As Integer)
        If (index < 0) OrElse (index >= Me.List.Count) Then
            Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_INDEX)
        End If
    End Sub

    ''' <summary>
    ''' Iterating a copy lets the loop body change the list without disturbing the enumeration; when
    ''' both are given, order takes precedence over reverse.
    ''' </summary>
    Private Function CopyList(ByVal order As IterateOrder?, ByVal reverse As Boolean) As List(Of Integer)
        Dim copy = Me.List.ToList()
        If order IsNot Nothing Then
            If order.Value = IterateOrder.Ascending Then
                copy.Sort()
            Else
                copy.Sort(Function(value1 As Integer, value2 As Integer) value2.CompareTo(value1))
            End If
        ElseIf reverse Then
            copy.Reverse()
        End If

        Return copy
    End Function

    ''' <summary>
    ''' Sources are tried in this order: an "items" term, then the first sub-term's string, then the
    ''' node's own value, and finally the context entry.
    ''' </summary>
    Private Function InitList(ByVal ctx As Context) As List(Of Integer)
        Dim values As New List(Of Integer)

        Dim items = Me.Node.GetTerm("items", False)
        If items IsNot Nothing Then
            For Each subTerm In items.Node.SubTerms
                Dim value = subTerm.GetInteger(ctx)
                If value IsNot Nothing Then values.Add(value.Value)
            Next subTerm
        Else
            Dim dsv As String = Nothing
            If Me.Node.SubTerms.Count > 0 Then
                dsv = Me.Node.SubTerms(0).GetString(ctx)
            ElseIf Me.Node.HasValue() Then
                dsv = Me.Node.GetStringValue()
            End If

            Dim value As IEnumerable(Of Integer) = Nothing
            If dsv IsNot Nothing Then
                ' The node supplies the separator, with "," passed to GetSeparator.
                value = Me.Split(dsv, Me.Node.GetSeparator(","))
            ElseIf Me.IsContext Then
                ' If nothing is stored under ID, value stays Nothing and the list starts empty.
                ctx.Values.TryGetValue(Of IEnumerable(Of Integer))(Me.ID, value)
            End If

            If value IsNot Nothing Then values.AddRange(value)
        End If

        If Me.IsContext Then ctx.SetObject(Me.ID, values)

        Return values
    End Function

    Friend Iterator Function Iterate(ByVal ctx As Context, ByVal order As IterateOrder?, ByVal reverse As Boolean) As IEnumerable(Of Term) Implements IListTerm.Iterate
        Dim items = Me.CopyList(order, reverse)

        ' Because the pop is in Finally, ItemValue is also restored when a consumer leaves the
        ' loop early and the iterator is disposed.
        Me.ValueStack.Push(Me.ItemValue)
        Try
            For Each value In items
                Me.ItemValue = value
                ' Each step yields the same object, so callers must read its value before
                ' advancing to the next item.
                Yield Me
            Next value
        Finally
            Me.ItemValue = Me.ValueStack.Pop()
        End Try
    End Function

    Private Iterator Function Split(ByVal dsv As String, ByVal sep As String) As IEnumerable(Of Integer)
        For Each item In dsv.SplitEx(sep)
            Dim value As Integer
            ' The RuleException reports the offending item text, and any items already yielded
            ' stay with the caller.
            If Not item.TryParse(value) Then
                Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_VALUE, item)
            End If

            Yield value
        Next item
    End Function

End Class

End Namespace
