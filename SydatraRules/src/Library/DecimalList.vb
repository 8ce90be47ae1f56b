' Implements a rule-language list of decimals that is built from a tree node, can be changed and
' queried by value or index, and can be iterated as a term. InitList fills the list once during
' construction from child "items" terms, from separated text, or from decimals already stored in
' the context under the same ID, and stores the result in the context when the list is
' context-bound. Iterate exposes each element by setting ItemValue and yielding the object itself,
' so GetDecimalValue returns the current element. ValueStack saves and restores the previous
' element so iterations can nest.
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class DecimalList
        Inherits DecimalTerm
        Implements IListTerm

        ''' <summary>
        ''' Key under which a context-bound list is looked up in and stored into the context.
        ''' </summary>
        Private ReadOnly ID As String

        Private ReadOnly List As List(Of Decimal)
        ''' <summary>
        ''' Element currently exposed through GetDecimalValue; it is Nothing outside any iteration
        ''' and is set per element by Iterate.
        ''' </summary>
        Private ItemValue As Decimal?
        ''' <summary>
        ''' Holds the outer ItemValue for each active Iterate, so an inner loop over the same list
        ''' gives back the outer loop's current element when it ends.
        ''' </summary>
        Private ReadOnly ValueStack As New Stack(Of Decimal?)

        Friend ReadOnly Property Count As Integer Implements IListTerm.Count
            Get
                Return Me.List.Count
            End Get
        End Property

        Friend ReadOnly Property DataType As DataType Implements IListTerm.DataType
        Friend ReadOnly Property IsContext As Boolean Implements IListTerm.IsContext

        Friend Sub New(ctx As Context, node As TreeNode, id As String, dataType As DataType, isContext As Boolean)
            MyBase.New(node)

            Me.ID = id
            Me._DataType = dataType
            Me._IsContext = isContext

            ' InitList runs last because it reads ID and IsContext, which must already be set.
            Me.List = InitList(ctx)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?
            Return Me.ItemValue
        End Function

        Friend Sub Add(ctx As Context, that As Term) Implements IListTerm.Add
            Dim ValueDec = that.GetDecimal(ctx)
            ' A term without a decimal value is ignored here; Contains then gives False, IndexOf
            ' gives -1, and Remove and AssignItemTo do nothing.
            If Not ValueDec.HasValue Then Exit Sub
            Me.List.Add(ValueDec.Value)
        End Sub

        Friend Sub Append(dsv As String, sep As String) Implements IListTerm.Append
            ' Split parses lazily, so values before an unparsable one are already added when it
            ' throws: appending "1.5,2,x" adds 1.5 and 2, then fails on x.
            For Each ValueDec In Me.Split(dsv, sep)
                Me.List.Add(ValueDec)
            Next
        End Sub

        Friend Sub Clear() Implements IListTerm.Clear
            Me.List.Clear()
        End Sub

        Friend Function Contains(ctx As Context, that As Term) As Boolean Implements IListTerm.Contains
            Dim ValueDec = that.GetDecimal(ctx)
            If Not ValueDec.HasValue Then Return False
            Return Me.List.Contains(ValueDec.Value)
        End Function

        Friend Function IndexOf(ctx As Context, that As Term, last As Boolean) As Integer Implements IListTerm.IndexOf
            Dim ValueDec = that.GetDecimal(ctx)
            If Not ValueDec.HasValue Then Return -1
            If last Then
                Return Me.List.LastIndexOf(ValueDec.Value)
            Else
                Return Me.List.IndexOf(ValueDec.Value)
            End If
        End Function

        Friend Sub Remove(ctx As Context, that As Term) Implements IListTerm.Remove
            Dim ValueDec = that.GetDecimal(ctx)
            If Not ValueDec.HasValue Then Exit Sub
            ' Only the first matching element is removed.
            Me.List.Remove(ValueDec.Value)
        End Sub

        Friend Sub RemoveAt(ctx As Context, index As Integer) Implements IListTerm.RemoveAt
            Me.CheckIndex(index)
            Me.List.RemoveAt(index)
        End Sub

        Public Sub Reverse() Implements IListTerm.Reverse
            Me.List.Reverse()
        End Sub

        Friend Sub Sort(order As IterateOrder) Implements IListTerm.Sort
            If order = IterateOrder.Ascending Then
                Me.List.Sort()
            Else
                ' Swapping the comparison arguments sorts descending, so {3,1,2} becomes {3,2,1}.
                Me.List.Sort(Function(a, b) b.CompareTo(a))
            End If
        End Sub

        Friend Sub Undefine(ctx As Context) Implements IUndefinable.Undefine
            ' Only the context entry is removed; the elements held in List stay.
            If Me.IsContext Then ctx.Values.Remove(ID)
        End Sub

        Friend Sub AssignItemTo(ctx As Context, index As Integer, that As Term) Implements IListTerm.AssignItemTo
            Me.CheckIndex(index)
            Dim Value = that.GetDecimal(ctx)
            If Not Value.HasValue Then Exit Sub
            Me.List(index) = Value.Value
        End Sub

        Friend Function CompareItemTo(ctx As Context, index As Integer, that As Term, ignoreCase As Boolean) As Integer? Implements IListTerm.CompareItemTo
            Dim Value1 = Me.GetDecimalItem(ctx, index)
            Dim Value2 = that.GetDecimal(ctx)
            If Not Value2.HasValue Then Return Nothing
            ' The ignoreCase flag has no effect for decimals; the result is negative, zero or
            ' positive per Decimal.CompareTo, or Nothing when the other term has no decimal.
            Return Value1.CompareTo(Value2.Value)
        End Function

        Friend Function GetBooleanItem(ctx As Context, index As Integer) As Boolean Implements IListTerm.GetBooleanItem
            ' Relies on implicit conversion, so any nonzero element gives True.
            Return Me.GetDecimalItem(ctx, index)
        End Function

        Friend Function GetDateItem(ctx As Context, index As Integer) As Date Implements IListTerm.GetDateItem
            ' The element is converted to a Long and used as the tick count of the Date.
            Return New Date(Me.GetLongItem(ctx, index))
        End Function

        Friend Function GetDecimalItem(ctx As Context, index As Integer) As Decimal Implements IListTerm.GetDecimalItem
            Me.CheckIndex(index)
            Return Me.List(index)
        End Function

        Friend Function GetIntegerItem(ctx As Context, index As Integer) As Integer Implements IListTerm.GetIntegerItem
            ' Implicit narrowing rounds to the nearest integer with ties to even, so 2.5 gives 2,
            ' and throws OverflowException when the element is out of range.
            Return Me.GetDecimalItem(ctx, index)
        End Function

        Friend Function GetLongItem(ctx As Context, index As Integer) As Long Implements IListTerm.GetLongItem
            Return Me.GetDecimalItem(ctx, index)
        End Function

        Friend Function GetStringItem(ctx As Context, index As Integer) As String Implements IListTerm.GetStringItem
            Return Me.GetDecimalItem(ctx, index)
        End Function

        Friend Function GetItemValue(ctx As Context, index As Integer) As Object Implements IListTerm.GetItemValue
            Return Me.GetDecimalItem(ctx, index)
        End Function

        Friend Function ItemHasValue(ctx As Context, index As Integer) As Boolean Implements IListTerm.ItemHasValue
            ' Elements are never null, so an item has a value exactly when the index is in range;
            ' unlike the getters this does not throw.
            Return index >= 0 AndAlso index < Me.List.Count
        End Function

        Private Sub CheckIndex(index As Integer)
            If index < 0 OrElse index >= Me.List.Count Then Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_INDEX)
        End Sub

        Private Function CopyList(order As IterateOrder?, reverse As Boolean) As List(Of Decimal)
            ' Iteration works on a copy, so sorting or reversing for a loop leaves the stored
            ' order unchanged, and changes made during the loop do not affect it.
            Dim NewList = Me.List.ToList()

            ' A requested order takes precedence; reverse applies only when order is Nothing.
            If order.HasValue Then
                If order.Value = IterateOrder.Ascending Then
                    NewList.Sort()
                Else
                    NewList.Sort(Function(a, b) b.CompareTo(a))
                End If
            ElseIf reverse Then
                NewList.Reverse()
            End If

            Return NewList
        End Function

        Private Function InitList(ctx As Context) As List(Of Decimal)
            Dim newList As New List(Of Decimal)

            Dim items As Term = Me.Node.GetTerm("items", False)

            If items IsNot Nothing Then

                '   Items from "items" terms.
                For Each item_term In items.Node.SubTerms
                    Dim ValueDec = item_term.GetDecimal(ctx)
                    ' Children that yield no decimal are skipped.
                    If Not ValueDec.HasValue Then Continue For
                    newList.Add(ValueDec.Value)
                Next

            Else

                Dim ValueText As String = Nothing
                ' Without "items", the text comes from the first subterm if there is one,
                ' otherwise from the node's own value; with neither, ValueText stays Nothing.
                If Me.Node.SubTerms.Count > 0 Then
                    ValueText = Me.Node.SubTerms(0).GetString(ctx)
                ElseIf Me.Node.HasValue() Then
                    ValueText = Me.Node.GetStringValue()
                End If

                Dim DSV As IEnumerable(Of Decimal) = Nothing
                If ValueText IsNot Nothing Then
                    DSV = Me.Split(ValueText, Me.Node.GetSeparator(","))
                ElseIf Me.IsContext Then
                    ' With no text, a context-bound list starts from the decimals already stored
                    ' under its ID, if there are any.
                    ctx.Values.TryGetValue(Of IEnumerable(Of Decimal))(Me.ID, DSV)
                End If

                If DSV IsNot Nothing Then
                    ' AddRange enumerates the lazy Split here, so parse errors surface during
                    ' construction.
                    newList.AddRange(DSV)

                End If

            End If

            ' The same list object that this term mutates is stored in the context under ID.
            If Me.IsContext Then ctx.SetObject(Me.ID, newList)
            Return newList
        End Function

        Friend Iterator Function Iterate(ctx As Context, order As IterateOrder?, reverse As Boolean) As IEnumerable(Of Term) Implements IListTerm.Iterate

            ' Because this is an iterator, the copy is taken when enumeration starts, not when
            ' Iterate is called.
            Dim NewList = Me.CopyList(order, reverse)

            Try
                Me.ValueStack.Push(Me.ItemValue)

                For Each ValueDec In NewList
                    Me.ItemValue = ValueDec
                    ' Each yielded term is this same object, so a caller must read its value
                    ' before advancing.
                    Yield Me
                Next
            Finally
                ' Finally also runs when a For Each exits early and disposes the enumerator, so
                ' the outer element is restored in that case too.
                Me.ItemValue = Me.ValueStack.Pop()
            End Try

        End Function

        Private Iterator Function Split(dsv As String, sep As String) As IEnumerable(Of Decimal)
            For Each Value In dsv.SplitEx(sep)
                Dim ValueDec As Decimal
                ' Throws on the first piece of text that Decimal.TryParse rejects, naming that
                ' text in the error.
                If Not Decimal.TryParse(Value, ValueDec) Then Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_VALUE, Value)
                Yield ValueDec
            Next
        End Function

    End Class

End Namespace
