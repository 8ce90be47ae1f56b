' Holds a list of strings that rules can fill, search, edit, sort and loop over, while the term
' itself evaluates to the item the current loop step is on. The constructor picks ordinal or
' ignore-case matching from the node, then builds the list once from the node's items, its text
' or, for a context list, a sequence already stored in the context. A context list stores its
' built list in the context under its ID. Iterate walks a copy and saves the current item on a
' stack, so nested loops restore the outer item when they end.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class StringList
    Inherits StringTerm
    Implements IListTerm

    ''' <summary>
    ''' Key under which a context list is read from and stored in the context.
    ''' </summary>
    Private ReadOnly ID As String
    Private ReadOnly List As List(Of String)
    ''' <summary>
    ''' Comparer drives Contains and Sort, while Comparison drives IndexOf and Remove. Both are set
    ''' from the same ignore-case flag, so searching and ordering agree.
    ''' </summary>
    Private ReadOnly Comparer As StringComparer
    Private ReadOnly Comparison As StringComparison
    ''' <summary>
    ''' Item of the active Iterate step. It is Nothing outside any loop, and GetStringValue then
    ''' returns Nothing.
    ''' </summary>
    Private ItemValue As String
    ''' <summary>
    ''' Holds the outer ItemValue for each active Iterate, so nested loops over the same list unwind
    ''' to the right item.
    ''' </summary>
    Private ReadOnly ValueStack As New Stack(Of String)

    '' Context ''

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
    Private _DataType As DataType

    Friend ReadOnly Property IsContext As Boolean Implements IListTerm.IsContext
      Get
        Return Me._IsContext
      End Get
    End Property
    Private _IsContext As Boolean

    '' Code ''

    Friend Sub New(ByVal ctx As Context, ByVal node As TreeNode, ByVal id As String, ByVal dataType As DataType, ByVal isContext As Boolean)
      MyBase.New(node)

      Me.ID = id
      Me._DataType = dataType
      Me._IsContext = isContext

      ' The matching mode is fixed here for the life of the term.
      If (node.IgnoreCase()) Then
        Me.Comparer = StringComparer.OrdinalIgnoreCase
        Me.Comparison = StringComparison.OrdinalIgnoreCase
      Else
        Me.Comparer = StringComparer.Ordinal
        Me.Comparison = StringComparison.Ordinal
      End If

      ' InitList must run after ID and IsContext are set, because it reads both.
      Me.List = Me.InitList(ctx)
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
      Return Me.ItemValue
    End Function

    Friend Sub Add(ByVal ctx As Context, ByVal that As Term) Implements IListTerm.Add
      Dim str As String = that.GetString(ctx)

      ' A term with no string value is skipped, so Add never stores Nothing.
      If (str IsNot Nothing) Then
        Call Me.List.Add(str)
      End If
    End Sub

    Friend Sub Append(ByVal dsv As String, ByVal sep As String) Implements IListTerm.Append
      ' Pieces are appended to the end in the order the split yields them.
      For Each str As String In Me.Split(dsv, sep)
        Call Me.List.Add(str)
      Next
    End Sub

    Friend Sub Clear() Implements IListTerm.Clear
      Call Me.List.Clear()
    End Sub

    Friend Function Contains(ByVal ctx As Context, ByVal that As Term) As Boolean Implements IListTerm.Contains
      Dim str As String = that.GetString(ctx)

      ' A term with no value is never reported as contained.
      If (str Is Nothing) Then
        Return False
      End If

      Return Me.List.Contains(str, Me.Comparer)
    End Function

    Friend Function IndexOf(ByVal ctx As Context, ByVal that As Term, ByVal last As Boolean) As Integer Implements IListTerm.IndexOf
      Dim str As String = that.GetString(ctx)

      ' Returns -1 both for a missing value and for no match. For example, with items a, B, A
      ' under ignore-case, searching for a gives 0, or 2 when last is True.
      If (str Is Nothing) Then
        Return -1
      ElseIf (last) Then
        Return Me.List.FindLastIndex(Function(v) (String.Equals(v, str, Me.Comparison)))
      Else
        Return Me.List.FindIndex(Function(v) (String.Equals(v, str, Me.Comparison)))
      End If
    End Function

    Friend Sub Remove(ByVal ctx As Context, ByVal that As Term) Implements IListTerm.Remove
      Dim str As String = that.GetString(ctx)

      If (str IsNot Nothing) Then
        ' Only the first match is removed, so duplicates remain.
        Dim index As Integer = Me.List.FindIndex(Function(v) (String.Equals(v, str, Me.Comparison)))

        If (index >= 0) Then
          Call Me.List.RemoveAt(index)
        End If
      End If
    End Sub

    Friend Sub RemoveAt(ByVal ctx As Context, ByVal index As Integer) Implements IListTerm.RemoveAt
      ' An out-of-range index raises a rule error instead of the list's own exception.
      Me.CheckIndex(index)

      Call Me.List.RemoveAt(index)
    End Sub

    Public Sub Reverse() Implements IListTerm.Reverse
      Call Me.List.Reverse()
    End Sub

    Friend Sub Sort(ByVal order As IterateOrder) Implements IListTerm.Sort
      If (order = IterateOrder.Ascending) Then
        Call Me.List.Sort(Me.Comparer)
      Else
        ' Descending order swaps the comparer's arguments, so under ignore-case the items b, a, C
        ' sort to C, b, a.
        Call Me.List.Sort(Function(a, b) (Me.Comparer.Compare(b, a)))
      End If
    End Sub

    Friend Sub Undefine(ByVal ctx As Context) Implements IUndefinable.Undefine
      ' Only a context list is removed from ctx.Values. The items held by this term are left as
      ' they are.
      If (Me.IsContext) Then
        Call ctx.Values.Remove(Me.ID)
      End If
    End Sub

    'IListTerm'

    Friend Sub AssignItemTo(ByVal ctx As Context, ByVal index As Integer, ByVal that As Term) Implements IListTerm.AssignItemTo
      ' The index is checked before the value is read, so a bad index errors even when the value
      ' is missing. A missing value then leaves the item unchanged.
      Me.CheckIndex(index)

      Dim str As String = that.GetString(ctx)

      If (str IsNot Nothing) Then
        Me.List(index) = str
      End If
    End Sub

    ''' <summary>
    ''' Uses its own ignoreCase argument, not the list's comparer. Without it, equality and order
    ''' are both ordinal.
    ''' </summary>
    Friend Function CompareItemTo(ByVal ctx As Context, ByVal index As Integer, ByVal that As Term, ByVal ignoreCase As Boolean) As Integer? Implements IListTerm.CompareItemTo

      ' If either side has no value, the result has no value instead of a comparison.
      Dim k1 As String = Me.GetStringItem(ctx, index)

      If (k1 Is Nothing) Then
        Return Nothing
      End If

      Dim k2 As String = that.GetString(ctx)

      If (k2 Is Nothing) Then
        Return Nothing
      End If

      If (ignoreCase) Then
        If (String.Equals(k1, k2, StringComparison.OrdinalIgnoreCase)) Then
          Return 0
        Else
          ' The sign follows ignore-case ordinal order, so apple against Banana is negative.
          Return String.Compare(k1, k2, StringComparison.OrdinalIgnoreCase)
        End If
      Else
        If (String.Equals(k1, k2)) Then
          Return 0
        Else
          ' Ordinal order puts uppercase letters first, so apple against Banana is positive here.
          Return String.Compare(k1, k2, StringComparison.Ordinal)
        End If
      End If
    End Function

    Friend Function GetBooleanItem(ByVal ctx As Context, ByVal index As Integer) As Boolean Implements IListTerm.GetBooleanItem
      Dim str As String = Me.GetStringItem(ctx, index)
      Dim value As Boolean

      ' Items are converted on demand. Boolean.TryParse accepts only true or false, in any case
      ' and with surrounding spaces; any other text raises a rule error that shows the item.
      If (Not Boolean.TryParse(str, value)) Then
        Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_BOOL, str)
      End If

      Return value
    End Function

    Friend Function GetDateItem(ByVal ctx As Context, ByVal index As Integer) As Date Implements IListTerm.GetDateItem
      Dim str As String = Me.GetStringItem(ctx, index)
      Dim value As Date

      ' Date.TryParse uses the current culture, so the same item text can parse differently, or
      ' fail, under another culture.
      If (Not Date.TryParse(str, value)) Then
        Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_DATE, str)
      End If

      Return value
    End Function

    Friend Function GetDecimalItem(ByVal ctx As Context, ByVal index As Integer) As Decimal Implements IListTerm.GetDecimalItem
      Dim str As String = Me.GetStringItem(ctx, index)
      Dim value As Decimal

      If (Not Decimal.TryParse(str, value)) Then
        Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_DECIMAL, str)
      End If

      Return value
    End Function

    Friend Function GetIntegerItem(ByVal ctx As Context, ByVal index As Integer) As Integer Implements IListTerm.GetIntegerItem
      Dim str As String = Me.GetStringItem(ctx, index)
      Dim value As Integer

      ' A failed conversion raises a rule error carrying the item text, never a default value.
      If (Not str.TryParse(value)) Then
        Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_INT32, str)
      End If

      Return value
    End Function

    Friend Function GetLongItem(ByVal ctx As Context, ByVal index As Integer) As Long Implements IListTerm.GetLongItem
      Dim str As String = Me.GetStringItem(ctx, index)
      Dim value As Long

      If (Not str.TryParse(value)) Then
        Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_INT64, str)
      End If

      Return value
    End Function

    Friend Function GetStringItem(ByVal ctx As Context, ByVal index As Integer) As String Implements IListTerm.GetStringItem
      Me.CheckIndex(index)

      Return Me.List(index)
    End Function

    Friend Function GetItemValue(ByVal ctx As Context, ByVal index As Integer) As Object Implements IListTerm.GetItemValue
      Return Me.GetStringItem(ctx, index)
    End Function

    Friend Function ItemHasValue(ByVal ctx As Context, ByVal index As Integer) As Boolean Implements IListTerm.ItemHasValue
      ' Only the range is tested, so every index inside the list counts as having a value.
      Return ((index >= 0) AndAlso (index < Me.List.Count))
    End Function

    Private Sub CheckIndex(ByVal index As Integer)
      If ((index < 0) OrElse (index >= Me.List.Count)) Then
        Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_INDEX)
      End If
    End Sub

    Private Function CopyList(ByVal order As IterateOrder?, ByVal reverse As Boolean) As List(Of String)
      Dim copy As New List(Of String)(Me.List)

      ' A sort order overrides reverse, which only flips the stored order when no order is given.
      If (order IsNot Nothing) Then
        If (order.Value = IterateOrder.Ascending) Then
          copy.Sort(Me.Comparer)
        Else
          copy.Sort(Function(x, y) Me.Comparer.Compare(y, x))
        End If
      ElseIf (reverse) Then
        copy.Reverse()
      End If

      Return copy
    End Function

    Private Function InitList(ByVal ctx As Context) As List(Of String)
      Dim result As New List(Of String)
      ' Sources in priority order: an items child, where each sub-term gives one item; otherwise
      ' the first sub-term or the node's own text, split on its separator (comma by default);
      ' otherwise, for a context list, a sequence already stored under ID. Values that are Nothing
      ' are dropped from the items child and from the split or stored sequence.
      Dim itemsTerm As Term = Me.Node.GetTerm("items", False)

      If (itemsTerm IsNot Nothing) Then
        For Each _term As Term In itemsTerm.Node.SubTerms
          Dim _value As String = _term.GetString(ctx)

          If (_value IsNot Nothing) Then
            Call result.Add(_value)
          End If
        Next
      Else
        Dim str As String = Nothing

        If (Me.Node.SubTerms.Count > 0) Then
          str = Me.Node.SubTerms(0).GetString(ctx)
        ElseIf (Me.Node.HasValue()) Then
          str = Me.Node.GetStringValue()
        End If

        Dim values As IEnumerable(Of String) = Nothing

        If (str IsNot Nothing) Then
          values = Me.Split(str, Me.Node.GetSeparator(","))
        ElseIf (Me.IsContext) Then
          Call ctx.Values.TryGetValue(Of IEnumerable(Of String))(Me.ID, values)
        End If

        If (values IsNot Nothing) Then
          For Each _value As String In values.Where(Function(s) (s IsNot Nothing))
            Call result.Add(_value)
          Next
        End If
      End If

      ' The freshly built list is stored under ID, even when it was filled from a sequence read
      ' from that same key.
      If (Me.IsContext) Then
        Call ctx.SetObject(Me.ID, result)
      End If

      Return result
    End Function

    Friend Iterator Function Iterate(ByVal ctx As Context, ByVal order As IterateOrder?, ByVal reverse As Boolean) As IEnumerable(Of Term) Implements IListTerm.Iterate
      ' The loop walks a copy, so adding or removing items inside the loop body does not disturb
      ' it.
      Dim items As List(Of String) = Me.CopyList(order, reverse)

      Me.ValueStack.Push(Me.ItemValue)
      Try
        For Each _value As String In items
          Me.ItemValue = _value

          ' Each step yields this same term with ItemValue set, so callers must read the value
          ' before moving to the next step.
          Yield Me
        Next
      Finally
        ' Finally also runs when the consumer stops early and disposes the enumerator, so the
        ' outer item is always restored.
        Me.ItemValue = Me.ValueStack.Pop()
      End Try
    End Function

    ''' <summary>
    ''' Defers SplitEx until the result is enumerated.
    ''' </summary>
    Private Iterator Function Split(ByVal dsv As String, ByVal sep As String) As IEnumerable(Of String)
      For Each str As String In dsv.SplitEx(sep)
        Yield str
      Next
    End Function
  End Class
End Namespace
