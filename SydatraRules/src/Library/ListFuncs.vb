' These actions change a list held in the context's list table: adding, removing by value or by
' index, appending delimited text, clearing, reversing, sorting and replacing its contents. Each
' action finds its list the same way, through ctx.Lists.GetList, using either a fixed ID read from
' the node or, when an "id" term is given, that term at run time. The value-taking actions treat
' the id term, when present, as the first sub-term and skip it, so the remaining sub-terms are the
' values. Every action returns Continue.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class ListAdd
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      ' With an id term, the list name comes from evaluating that term and ID is never set.
      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim list As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
      ' Skipping one sub-term drops the id term. For example, sub-terms (id, a, b) give the values
      ' a and b, and with no id term all sub-terms are values.
      Dim i As Integer = If(IDTerm Is Nothing, 0, 1)

      For Each term As Term In Me.Node.SubTerms.Skip(i)
        ' The term itself, not an evaluated value, is handed to the list together with the
        ' context.
        list.Add(ctx, term)
      Next term

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("list-add", 1, Integer.MaxValue, 0, 0)

        Me.RegisterStringTerm("id", 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ListAdd(node)
      End Function 'Create

    End Class

  End Class 'ListAdd


  Friend NotInheritable Class ListRemove
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim list As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
      Dim i As Integer = If(IDTerm Is Nothing, 0, 1)

      For Each term As Term In Me.Node.SubTerms.Skip(i)
        ' Each written term is passed to the list's Remove in order, one call per term.
        list.Remove(ctx, term)
      Next term

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("list-remove", 1, Integer.MaxValue, 0, 0)

        Me.RegisterStringTerm("id", 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ListRemove(node)
      End Function 'Create

    End Class

  End Class 'ListRemove


  Friend NotInheritable Class ListRemoveAt
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim list As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
      Dim i As Integer = If(IDTerm Is Nothing, 0, 1)

      Dim indicies As New List(Of Integer)
      For Each term As Term In Me.Node.SubTerms.Skip(i)
        Dim index As Integer? = term.GetInteger(ctx)

        ' An index term that evaluates to no value is dropped without error.
        If index.HasValue Then indicies.Add(index.Value)
      Next term

      'Sort the list of indicies from greatest to least
      'while removing each item
      indicies.Sort(Function(a, b) b.CompareTo(a))
      ' Removing the highest index first keeps lower indices pointing at the same items. For
      ' indices 1 and 3, removing 1 first would shift the item at 3 down to 2, and the second call
      ' would hit the wrong item. A repeated index is removed twice, so the second call takes the
      ' item that moved into that slot.
      For Each index As Integer In indicies
        list.RemoveAt(ctx, index)
      Next index

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("list-remove-at", 1, Integer.MaxValue, 0, 0)

        Me.RegisterStringTerm("id", 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ListRemoveAt(node)
      End Function 'Create

    End Class

  End Class 'ListRemoveAt


  Friend NotInheritable Class ListAppend
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term
    Private ReadOnly Separator As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then Me.ID = node.GetID
      ' "," is passed to GetSeparator as the default separator.
      Me.Separator = node.GetSeparator(",")
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim list As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
      Dim i As Integer = If(IDTerm Is Nothing, 0, 1)

      For Each term As Term In Me.Node.SubTerms.Skip(i)
        ' Each sub-term is read as one string of values joined by Separator, for example "a,b,c",
        ' and handed whole to the list's Append.
        Dim DSV As String = term.GetString(ctx)

        If Not String.IsNullOrWhiteSpace(DSV) Then list.Append(DSV, Me.Separator)
      Next term

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("list-append", 1, Integer.MaxValue, 0, 0)

        Me.RegisterStringTerm("id", 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ListAppend(node)
      End Function 'Create

    End Class

  End Class 'ListAppend


  Friend NotInheritable Class ListClear
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm).Clear()

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("list-clear", 0, 1, 0, 0)

        Me.RegisterStringTerm("id")
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ListClear(node)
      End Function 'Create

    End Class

  End Class 'ListClear


  Friend NotInheritable Class ListReverse
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then Me.ID = node.GetID
    End Sub 'New

    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ' Reverse works on the list object itself, and no sub-term values are read.
      ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm).Reverse()

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("list-reverse", 0, 1, 0, 0)

        Me.RegisterStringTerm("id")
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ListReverse(node)
      End Function 'Create

    End Class

  End Class 'ListReverse


  Friend NotInheritable Class ListSort
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term
    Private ReadOnly Order As IterateOrder

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then Me.ID = node.GetID
      ' Order defaults to ascending when the node gives none. It is read once here, not on each
      ' execution.
      Me.Order = node.GetEnum(Of IterateOrder)("order", IterateOrder.Ascending)
    End Sub 'New

    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm).Sort(Me.Order)

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("list-sort", 0, 1, 0, 0)

        Me.RegisterStringTerm("id")
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ListSort(node)
      End Function 'Create

    End Class

  End Class 'ListSort


  Friend NotInheritable Class ListSet
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term
    Private ReadOnly DSVTerm As Term
    Private ReadOnly Separator As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      ' i counts the sub-terms the node must have. The id term, when present, comes first and the
      ' value string follows it.
      Dim i As Integer = 0
      Me.IDTerm = node.GetTerm("id", False)
      If Me.IDTerm Is Nothing Then
        Me.ID = node.GetID
      Else
        i += 1
      End If

      ' For example, with an id term and only one sub-term, i is 1, the check fails, i becomes 2,
      ' and the error says the keyword must contain 2 sub-terms. With no id term and no sub-terms,
      ' the error says 1 sub-term.
      If node.SubTerms.Count > i Then
        Me.DSVTerm = node.SubTerms(i)
      Else
        i += 1
        Throw New RuleException(node, "({0}) must contain {1} sub-term{2}.", node.Keyword, i, If(i = 1, String.Empty, "s"))
      End If
      Me.Separator = node.GetSeparator(",")
    End Sub 'New

    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim list As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
      Dim DSV As String = Me.DSVTerm.GetString(ctx)

      ' A blank value leaves the list untouched instead of emptying it. Otherwise the old items
      ' are cleared before the new ones are appended, so the list ends up holding only the newly
      ' parsed values.
      If Not String.IsNullOrWhiteSpace(DSV) Then
        list.Clear()
        list.Append(DSV, Me.Separator)
      End If

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("list-set", 1, 2, 0, 0)

        Me.RegisterStringTerm("id", 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ListSet(node)
      End Function 'Create

    End Class

  End Class 'ListSet

End Namespace
