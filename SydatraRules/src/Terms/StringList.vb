' Holds an ordered list of strings that rule code can build, search, sort and iterate, either
' local to this term or shared through the context under ID. The constructor picks an ordinal
' comparer, which ignores case when the node asks for that. InitList then fills the list from an
' items term, from a delimited string or from an existing context value, and writes the list back
' to the context when IsContext is set. The IListTerm members read or change the list by index or
' by value. Iterate walks a copy, exposes each element as this term's own string value through
' ItemValue, and restores the previous value afterwards.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class StringList
        Inherits StringTerm
        Implements IListTerm

#Region "Private Variables"

        ''' <summary>
        ''' The key for the list in the context, used only when IsContext is True.
        ''' </summary>
        Private ReadOnly ID As String
        Private ReadOnly IsContext As Boolean

        ''' <summary>
        ''' Comparer and Comparison are set together in the constructor, so Contains, IndexOf,
        ''' Remove and sorting all agree on case sensitivity.
        ''' </summary>
        Private ReadOnly Comparer As StringComparer
        Private ReadOnly Comparison As StringComparison

        ''' <summary>
        ''' The live list that every member reads or edits.
        ''' </summary>
        Private ReadOnly List As List(Of String)
        ''' <summary>
        ''' The current element during Iterate. GetString returns it, and it is Nothing outside any
        ''' iteration.
        ''' </summary>
        Private ItemValue As String
        ''' <summary>
        ''' Saves ItemValue across nested Iterate calls on this same list, so the outer loop's
        ''' current element comes back when the inner loop ends.
        ''' </summary>
        Private ReadOnly ValueStack As New Stack(Of String)

#End Region

#Region "Constructors"

        Friend Sub New(ctx As Context, node As TreeNode, id As String, isContext As Boolean)

            MyBase.New(node)

            Me.ID = id
            Me.IsContext = isContext

            If node.IgnoreCase() Then
                Me.Comparer = StringComparer.OrdinalIgnoreCase
                Me.Comparison = StringComparison.OrdinalIgnoreCase
            Else
                Me.Comparer = StringComparer.Ordinal
                Me.Comparison = StringComparison.Ordinal
            End If

            ' InitList reads ID and IsContext, so it must run after they are set.
            Me.List = Me.InitList(ctx)

        End Sub

#End Region

#Region "GetString()"

        ''' <summary>
        ''' Gives the element that the current Iterate loop has reached; since Iterate yields the
        ''' term itself, reading the loop variable's string lands here.
        ''' </summary>
        Public Overrides Function GetString(ctx As Context) As String
            Return Me.ItemValue
        End Function

#End Region

#Region "IListTerm Implementations"

        ''' <summary>
        ''' A null string is dropped rather than stored, matching the null filter in InitList.
        ''' </summary>
        Friend Sub Add(ctx As Context, that As Term) Implements IListTerm.Add
            Dim thatValue As String = that.GetString(ctx)
            If thatValue IsNot Nothing Then Me.List.Add(thatValue)
        End Sub

        '-----------------------------------------------------------------------

        Friend Sub Append(dsv As String, sep As String) Implements IListTerm.Append
            ' Pieces are appended after any existing items, in the order Split yields them.
            For Each str As String In Me.Split(dsv, sep)
                Me.List.Add(str)
            Next
        End Sub

        '-----------------------------------------------------------------------

        Friend Sub Clear() Implements IListTerm.Clear
            Me.List.Clear()
        End Sub

        '-----------------------------------------------------------------------

        Friend Function Contains(ctx As Context, that As Term) As Boolean Implements IListTerm.Contains
            Dim thatValue As String = that.GetString(ctx)
            ' A null value is never found; otherwise the match uses the list's comparer, so case
            ' is ignored when the node asked for it.
            If thatValue Is Nothing Then Return False
            Return Me.List.Contains(thatValue, Me.Comparer)
        End Function

        '-----------------------------------------------------------------------

        Friend Function IndexOf(ctx As Context, that As Term, last As Boolean) As Integer Implements IListTerm.IndexOf
            Dim thatValue As String = that.GetString(ctx)
            If thatValue Is Nothing Then Return -1
            ' With last set, the search runs from the end: for [a, B, b] with case ignored,
            ' IndexOf of b gives 2 instead of 0.
            If last Then Return Me.List.FindLastIndex(Function(str) String.Equals(str, thatValue, Me.Comparison))
            Return Me.List.FindIndex(Function(str) String.Equals(str, thatValue, Me.Comparison))
        End Function

        '-----------------------------------------------------------------------

        Friend Sub Remove(ctx As Context, that As Term) Implements IListTerm.Remove
            Dim thatValue As String = that.GetString(ctx)
            If thatValue Is Nothing Then Return
            ' Only the first match is removed, so removing x from [x, y, x] leaves [y, x].
            Dim index As Integer = Me.List.FindIndex(Function(str) String.Equals(str, thatValue, Me.Comparison))
            If index >= 0 Then Me.List.RemoveAt(index)
        End Sub

        '-----------------------------------------------------------------------

        Friend Sub RemoveAt(ctx As Context, index As Integer) Implements IListTerm.RemoveAt
            ' An out-of-range index raises a rule error before List.RemoveAt can throw its own
            ' exception.
            Me.CheckIndex(index)
            Me.List.RemoveAt(index)
        End Sub

        '-----------------------------------------------------------------------

        Public Sub Reverse()
            ' Reverses in place, unlike the reverse flag of Iterate, which works on a copy.
            Me.List.Reverse()
        End Sub

        '-----------------------------------------------------------------------

        Friend Sub Sort(order As IterateOrder) Implements IListTerm.Sort
            ' Any order other than Ascending sorts descending, by calling the same comparer with
            ' its arguments swapped.
            Select Case order
                Case IterateOrder.Ascending
                    Me.List.Sort(Me.Comparer)
                Case Else
                    Me.List.Sort(Function(a, b) Me.Comparer.Compare(b, a))
            End Select
        End Sub

        '-----------------------------------------------------------------------

        Friend Sub Undefine(ctx As Context) Implements IListTerm.Undefine
            ' Only a context-backed list is removed from the context, and the list's own items are
            ' left as they are.
            If Me.IsContext Then ctx.RemoveValue(Me.ID)
        End Sub

#End Region

#Region "Friend Methods"

        Friend Sub AssignItemTo(ctx As Context, index As Integer, that As Term) Implements IListTerm.AssignItemTo
            Me.CheckIndex(index)
            Dim thatValue As String = that.GetString(ctx)
            ' A null value leaves the slot unchanged, but an out-of-range index still raises the
            ' rule error first.
            If thatValue IsNot Nothing Then Me.List(index) = thatValue
        End Sub

        '-----------------------------------------------------------------------

        Friend Function CompareItemTo(ctx As Context, index As Integer, that As Term, ignoreCase As Boolean) As Integer? Implements IListTerm.CompareItemTo
            ' Returns null when either string is null, so callers can tell a missing comparison
            ' from an equal result of 0.
            Dim value As String = Me.GetStringItem(ctx, index)
            If value Is Nothing Then Return Nothing

            Dim thatValue As String = that.GetString(ctx)
            If thatValue Is Nothing Then Return Nothing

            ' The ignoreCase argument decides here, not the comparer chosen in the constructor.
            If ignoreCase Then
                If String.Equals(value, thatValue, StringComparison.OrdinalIgnoreCase) Then Return 0
                Return String.Compare(value, thatValue, StringComparison.OrdinalIgnoreCase)
            End If

            ' Equality and order here are both ordinal.
            If String.Equals(value, thatValue) Then Return 0
            Return String.Compare(value, thatValue, StringComparison.Ordinal)

        End Function

        '-----------------------------------------------------------------------

        Friend Function GetBooleanItem(ctx As Context, index As Integer) As Boolean Implements IListTerm.GetBooleanItem
            Dim str As String = Me.GetStringItem(ctx, index)
            Dim value As Boolean
            ' Boolean.TryParse accepts only true or false, in any case and with surrounding
            ' spaces, so an item such as yes raises a conversion error that names the item.
            If Not Boolean.TryParse(str, value) Then Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_BOOL, str)
            Return value
        End Function

        '-----------------------------------------------------------------------

        Friend Function GetDateItem(ctx As Context, index As Integer) As Date Implements IListTerm.GetDateItem
            Dim str As String = Me.GetStringItem(ctx, index)
            Dim value As Date
            ' Date.TryParse follows the current culture, so the same item can parse on one machine
            ' and fail on another.
            If Not Date.TryParse(str, value) Then Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_DATE, str)
            Return value
        End Function

        '-----------------------------------------------------------------------

        Friend Function GetDecimalItem(ctx As Context, index As Integer) As Decimal Implements IListTerm.GetDecimalItem
            Dim str As String = Me.GetStringItem(ctx, index)
            Dim value As Decimal
            If Not Decimal.TryParse(str, value) Then Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_DECIMAL, str)
            Return value
        End Function

        '-----------------------------------------------------------------------

        Friend Function GetIntegerItem(ctx As Context, index As Integer) As Integer Implements IListTerm.GetIntegerItem
            Dim str As String = Me.GetStringItem(ctx, index)
            Dim value As Integer
            ' TryParse here is an extension on String, and a failure raises a rule error that
            ' names the item.
            If Not str.TryParse(value) Then Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_INT32, str)
            Return value
        End Function

        '-----------------------------------------------------------------------

        Friend Function GetLongItem(ctx As Context, index As Integer) As Long Implements IListTerm.GetLongItem
            Dim str As String = Me.GetStringItem(ctx, index)
            Dim value As Long
            If Not str.TryParse(value) Then Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_INT64, str)
            Return value
        End Function

        '-----------------------------------------------------------------------

        Friend Function GetStringItem(ctx As Context, index As Integer) As String Implements IListTerm.GetStringItem
            ' Every typed item reader passes through here, so all of them share the same range
            ' check.
            Me.CheckIndex(index)
            Return Me.List(index)
        End Function

        '-----------------------------------------------------------------------

        Friend Function GetItemValue(ctx As Context, index As Integer) As Object Implements IListTerm.GetItemValue
            Return Me.GetStringItem(ctx, index)
        End Function

        '-----------------------------------------------------------------------

        Friend Function ItemHasValue(ctx As Context, index As Integer) As Boolean Implements IListTerm.ItemHasValue
            ' Unlike the readers, this tests the range without raising an error, so an index of -1
            ' or of Count gives False.
            Return index >= 0 AndAlso index < Me.List.Count
        End Function

        '-----------------------------------------------------------------------

        Friend ReadOnly Property Count As Integer
            Get
                Return Me.List.Count
            End Get
        End Property

#End Region

#Region "Iterate()"

        Friend Iterator Function Iterate(ctx As Context, order As IterateOrder?, reverse As Boolean) As IEnumerable(Of Term) Implements IListTerm.Iterate
            ' The walk runs over a copy, so the loop body may add, remove or sort items without
            ' disturbing it.
            Dim items As List(Of String) = Me.CopyList(order, reverse)
            Try
                ' The previous ItemValue is saved before the first item and restored in Finally,
                ' which runs when the loop ends or when the enumerator is disposed early.
                Me.ValueStack.Push(Me.ItemValue)
                For Each item As String In items
                    Me.ItemValue = item
                    ' Yields this same term every time, and the element it stands for is whatever
                    ' ItemValue holds at that moment.
                    Yield Me
                Next
            Finally
                Me.ItemValue = Me.ValueStack.Pop()
            End Try
        End Function

#End Region

#Region "Private Methods"

        Private Sub CheckIndex(index As Integer)
            If index < 0 OrElse index >= Me.List.Count Then Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_INDEX)
        End Sub

        '-----------------------------------------------------------------------

        Private Function CopyList(order As IterateOrder?, reverse As Boolean) As List(Of String)
            ' A sort order, when given, takes precedence and reverse is then ignored; with
            ' neither, the copy keeps the list's order.
            Dim list As List(Of String) = Me.List.ToList
            If order.HasValue Then
                Select Case order.Value
                    Case IterateOrder.Ascending
                        list.Sort(Me.Comparer)
                    Case Else
                        list.Sort(Function(a, b) Me.Comparer.Compare(b, a))
                End Select
            ElseIf reverse Then
                list.Reverse()
            End If
            Return list
        End Function

        '-----------------------------------------------------------------------

        Private Function InitList(ctx As Context) As List(Of String)

            '-------------------------------------------------------------------
            '   Initialize the list from the <items> term, the <dsv-value>     '
            '   or the context value.                                           '
            '-------------------------------------------------------------------

            Dim list As New List(Of String)
            ' An items child takes priority, and only without one are a delimited string or the
            ' context consulted.
            Dim items As Term = Me.Node.GetTerm("items", False)

            If items IsNot Nothing Then

                For Each term As Term In items.Node.SubTerms

                    Dim itemValue As String = term.GetString(ctx)
                    If itemValue IsNot Nothing Then list.Add(itemValue)

                Next

            Else

                Dim dsv As String = Nothing

                ' A sub-term supplies the delimited string before the node's own value does, and
                ' GetSeparator is given a comma, so with that separator "a,b,c" yields three
                ' items.
                If Me.Node.SubTerms.Count > 0 Then
                    dsv = Me.Node.SubTerms(0).GetString(ctx)
                ElseIf Me.Node.HasValue() Then
                    dsv = Me.Node.GetStringValue()
                End If

                Dim values As IEnumerable(Of String) = Nothing

                If dsv IsNot Nothing Then
                    values = Me.Split(dsv, Me.Node.GetSeparator(","))
                ElseIf Me.IsContext Then
                    ' With no delimited string, a context-backed list takes its items from any
                    ' value already stored under ID.
                    ctx.TryGetValue(Me.ID, values)
                End If

                If values IsNot Nothing Then

                    '-----------------------------------------------------------
                    '   Ensure the list does not contain null values.           '
                    '-----------------------------------------------------------

                    For Each item As String In From s In values Where s IsNot Nothing
                        list.Add(item)
                    Next

                End If

            End If

            '-------------------------------------------------------------------
            '   Update the context value.                                       '
            '-------------------------------------------------------------------

            If Me.IsContext Then ctx(Me.ID) = list
            Return list

        End Function

        '-----------------------------------------------------------------------

        Private Iterator Function Split(dsv As String, sep As String) As IEnumerable(Of String)

            '-------------------------------------------------------------------
            '   Splits a delimited string value into the individual items of   '
            '   the list.                                                       '
            '-------------------------------------------------------------------

            For Each str As String In dsv.Splitter(sep)
                ' Delegates to the Splitter extension on String and yields each piece lazily as
                ' the caller enumerates.
                Yield str
            Next

        End Function

#End Region

    End Class

End Namespace
