' Holds a list of dates for the rule engine and exposes it through the generic list-term
' operations. The list is filled at construction from child item terms, a separated string or a
' value already in the context, and a context-backed list is handed to the context under its ID.
' Iterate yields this same term once per date, setting ItemValue so that GetDateValue reports the
' current element. The value stack restores the outer element when iterations nest.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class DateList
    Inherits DateTerm
    Implements IListTerm

    Private ReadOnly ID As String

    Private ReadOnly List As List(Of Date)

    ''' <summary>
    ''' Current element during Iterate; Nothing before any iteration starts.
    ''' </summary>
    Private ItemValue As Date?
    ''' <summary>
    ''' Saves ItemValue across nested or re-entrant Iterate calls so each one restores its caller's
    ''' element.
    ''' </summary>
    Private ReadOnly ValueStack As New Stack(Of Date?)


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
      Me.DataType = dataType
      Me.IsContext = isContext
      Me.List = Me.InitList(ctx)
    End Sub


    ''' <summary>
    ''' Returns the iteration's current element, not the list, so the term only reads as a date
    ''' while Iterate is active.
    ''' </summary>
    Protected Overrides Function GetDateValue(ctx As Context) As Date?
      Return Me.ItemValue
    End Function


    ''' <summary>
    ''' A term with no date value is silently ignored rather than added or rejected.
    ''' </summary>
    Friend Sub Add(ctx As Context, that As Term) Implements IListTerm.Add
      Dim d = that.GetDate(ctx)
      If d.HasValue Then
        Me.List.Add(d.Value)
      End If
    End Sub

    ''' <summary>
    ''' Split is lazy, so if a later piece fails to parse, the earlier pieces have already been
    ''' added when the exception is thrown.
    ''' </summary>
    Friend Sub Append(dsv As String, sep As String) Implements IListTerm.Append
      For Each d In Me.Split(dsv, sep)
        Me.List.Add(d)
      Next d
    End Sub

    Friend Sub Clear() Implements IListTerm.Clear
      Me.List.Clear()
    End Sub

    Friend Function Contains(ctx As Context, that As Term) As Boolean Implements IListTerm.Contains
      Dim d = that.GetDate(ctx)
      If Not d.HasValue Then Return False
      Return Me.List.Contains(d.Value)
    End Function

    ''' <summary>
    ''' Returns -1 both when the date is absent from the list and when the term has no date.
    ''' </summary>
    Friend Function IndexOf(ctx As Context, that As Term, last As Boolean) As Integer Implements IListTerm.IndexOf
      Dim d = that.GetDate(ctx)
      Select Case True
        Case Not d.HasValue : Return -1
        Case last : Return Me.List.LastIndexOf(d.Value)
        Case Else : Return Me.List.IndexOf(d.Value)
      End Select
    End Function

    Friend Sub Remove(ctx As Context, that As Term) Implements IListTerm.Remove
      Dim d = that.GetDate(ctx)
      If d.HasValue Then
        Me.List.Remove(d.Value)
      End If
    End Sub

    Friend Sub RemoveAt(ctx As Context, index As Integer) Implements IListTerm.RemoveAt
      Me.CheckIndex(index)
      Me.List.RemoveAt(index)
    End Sub

    Public Sub Reverse() Implements IListTerm.Reverse
      Me.List.Reverse()
    End Sub

    ''' <summary>
    ''' Any order other than Ascending sorts newest first.
    ''' </summary>
    Friend Sub Sort(order As IterateOrder) Implements IListTerm.Sort
      If order = IterateOrder.Ascending Then
        Me.List.Sort()
      Else
        ' Swapping the arguments inverts the comparison, which gives descending order.
        Me.List.Sort(Function(a, b) b.CompareTo(a))
      End If
    End Sub

    Friend Sub Undefine(ctx As Context) Implements IUndefinable.Undefine
      ' Only the context entry is removed; this instance's list keeps its items.
      If Me.IsContext Then ctx.Values.Remove(Me.ID)
    End Sub


    Friend Sub AssignItemTo(ctx As Context, index As Integer, that As Term) Implements IListTerm.AssignItemTo
      ' The index is validated before the term is evaluated, so a bad index throws even when the
      ' term has no date.
      Me.CheckIndex(index)
      Dim d = that.GetDate(ctx)
      ' A term without a date leaves the item unchanged.
      If d.HasValue Then Me.List.Item(index) = d.Value
    End Sub

    Friend Function CompareItemTo(ctx As Context, index As Integer, that As Term, ignoreCase As Boolean) As Integer? Implements IListTerm.CompareItemTo
      Dim d1 = Me.GetDateItem(ctx, index)
      Dim d2 = that.GetDate(ctx)
      If Not d2.HasValue Then Return Nothing
      ' Returns Nothing instead of an ordering when the other term has no date.
      Return d1.CompareTo(d2.Value)
    End Function

    Friend Function GetBooleanItem(ctx As Context, index As Integer) As Boolean Implements IListTerm.GetBooleanItem
      Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_DATE_TO_BOOL, Me.Keyword)
    End Function

    Friend Function GetDateItem(ctx As Context, index As Integer) As Date Implements IListTerm.GetDateItem
      Me.CheckIndex(index)
      Return Me.List.Item(index)
    End Function

    Friend Function GetDecimalItem(ctx As Context, index As Integer) As Decimal Implements IListTerm.GetDecimalItem
      ' Exposes the date as its tick count, the same number GetLongItem returns.
      Return New Decimal(Me.GetDateItem(ctx, index).Ticks)
    End Function

    Friend Function GetIntegerItem(ctx As Context, index As Integer) As Integer Implements IListTerm.GetIntegerItem
      Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_DATE_TO_INT32, Me.Keyword)
    End Function

    Friend Function GetLongItem(ctx As Context, index As Integer) As Long Implements IListTerm.GetLongItem
      Return Me.GetDateItem(ctx, index).Ticks
    End Function

    Friend Function GetStringItem(ctx As Context, index As Integer) As String Implements IListTerm.GetStringItem
      Return CStr(Me.GetDateItem(ctx, index))
    End Function

    Friend Function GetItemValue(ctx As Context, index As Integer) As Object Implements IListTerm.GetItemValue
      Return Me.GetDateItem(ctx, index)
    End Function

    Friend Function ItemHasValue(ctx As Context, index As Integer) As Boolean Implements IListTerm.ItemHasValue
      ' Items are non-nullable dates, so any in-range index has a value.
      Return index >= 0 AndAlso index < Me.List.Count
    End Function


    Private Sub CheckIndex(index As Integer)
      If index < 0 OrElse index >= Me.List.Count Then
        Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_INDEX)
      End If
    End Sub

    Private Function CopyList(order? As IterateOrder, reverse As Boolean) As List(Of Date)
      ' Works on a copy, so Add or Remove calls made while Iterate is running do not disturb the
      ' enumeration.
      Dim dates = Me.List.ToList
      ' An explicit order takes precedence, and reverse is then ignored.
      If order.HasValue Then
        If order.Value = IterateOrder.Ascending Then
          dates.Sort()
        Else
          dates.Sort(Function(a, b) b.CompareTo(a))
        End If
      ElseIf reverse Then
        dates.Reverse()
      End If
      Return dates
    End Function

    ''' <summary>
    ''' Sources are tried in order: child terms under "items", then the first sub-term as a string,
    ''' then the node's own value, then the context value for a context term. Strings are split on
    ''' the node's separator, defaulting to ",".
    ''' </summary>
    Private Function InitList(ctx As Context) As List(Of Date)
      Dim result As New List(Of Date)
      Dim items = Me.Node.GetTerm("items", False)
      If items IsNot Nothing Then
        For Each node As Term In items.Node.SubTerms
          Dim d = node.GetDate(ctx)
          ' Child terms that yield no date are skipped.
          If d.HasValue Then result.Add(d.Value)
        Next node
      Else
        Dim s As String = Nothing
        If Me.Node.SubTerms.Count > 0 Then
          s = Me.Node.SubTerms(0).GetString(ctx)
        ElseIf Me.Node.HasValue() Then
          s = Me.Node.GetStringValue
        End If
        Dim dates As IEnumerable(Of Date) = Nothing
        If s IsNot Nothing Then
          dates = Me.Split(s, Me.Node.GetSeparator(","))
        ElseIf Me.IsContext Then
          ' Reached only when there is no string source, so a context term reuses the dates
          ' already stored under its ID.
          ctx.Values.TryGetValue(Me.ID, dates)
        End If
        If dates IsNot Nothing Then result.AddRange(dates)
      End If
      If Me.IsContext Then ctx.SetObject(Me.ID, result)
      Return result
    End Function

    Friend Iterator Function Iterate(ctx As Context, order? As IterateOrder, reverse As Boolean) As IEnumerable(Of Term) Implements IListTerm.Iterate
      Dim dates = Me.CopyList(order, reverse)
      ' Pushed before the Try block, so the Finally block always has a matching value to pop.
      Me.ValueStack.Push(Me.ItemValue)
      Try
        For Each d In dates
          Me.ItemValue = d
          Yield Me
        Next d
      Finally
        ' Finally also runs when the consumer stops early and disposes the enumerator, so the
        ' outer element is always restored.
        Me.ItemValue = Me.ValueStack.Pop()
      End Try
    End Function

    Private Iterator Function Split(dsv As String, sep As String) As IEnumerable(Of Date)
      For Each s In dsv.SplitEx(sep)
        Dim d As Date
        ' Date.TryParse uses the current culture, and the first unparseable piece aborts the whole
        ' parse with that piece in the message.
        If Not Date.TryParse(s, d) Then
          Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_VALUE, s)
        End If
        Yield d
      Next s
    End Function
  End Class
End Namespace
