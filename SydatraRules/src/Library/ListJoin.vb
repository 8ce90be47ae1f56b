' String term that joins the items of a list into one text, and also exposes the list through
' IListRef with the same order settings. Its options are read once in the constructor: an optional
' format, line breaks after separators, a separator that defaults to ",", an optional sort order
' and a reverse flag. At evaluation it iterates the list and appends the string of each item that
' is not blank.
Imports System.Text
Imports Sydatra.Rules.Internals

Namespace Library
    Friend NotInheritable Class ListJoin
        Inherits StringTerm
        Implements IListRef

#Region " Local Members "

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly Format As String
        Private ReadOnly Linefeeds As Boolean
        Private ReadOnly Separator As String
        Private ReadOnly Order As IterateOrder?
        Private ReadOnly Reverse As Boolean

#End Region

#Region " Constructor "

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID
            Me.Format = node.GetString("fmt", Nothing)
            Me.Linefeeds = node.GetBoolean("lf", False)
            Me.Separator = node.GetJoinSeparator(",")
            ' Order stays Nothing unless sort is true, and then "order" defaults to Ascending;
            ' whether Reverse still applies is decided by the list's Iterate.
            If node.GetBoolean("sort", False) Then
                Me.Order = node.GetEnum(Of IterateOrder)("order", IterateOrder.Ascending)
            End If
            Me.Reverse = node.GetBoolean("reverse", False)
        End Sub

#End Region

#Region " Base Overrides "

        Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
            Dim result As New StringBuilder
            Dim list As IListTerm = Me.GetList(ctx)
            ' Item values are read inside the loop because an iterating list may yield the same
            ' term with a changing current value.
            For Each item As Term In list.Iterate(ctx, Order, Me.Reverse)
                Dim value As String = item.GetString(ctx)
                ' Blank or empty item strings are dropped entirely, so they never produce doubled
                ' separators.
                If Not String.IsNullOrWhiteSpace(value) Then
                    If result.Length > 0 Then
                        If Me.Linefeeds Then
                            ' AppendLine writes the separator and then a line break; the items
                            ' "True" and "False" with "," give "True," and "False" on separate
                            ' lines.
                            result.AppendLine(Me.Separator)
                        Else
                            result.Append(Me.Separator)
                        End If
                    End If
                    If Me.Format Is Nothing Then
                        result.Append(value)
                    Else
                        ' The item is argument {0}; with fmt "[{0}]" and separator ",", the items
                        ' True and False join to "[True],[False]".
                        result.AppendFormat(Me.Format, value)
                    End If
                End If
            Next
            Return result.ToString
        End Function

#End Region

#Region " IListRef "

        Private Function GetList(ByVal ctx As Context) As IListTerm Implements IListRef.GetList
            Return ctx.Lists.GetList(MyBase.Node, Me.ID, Me.IDTerm)
        End Function

        Private Function Iterate(ByVal ctx As Context) As IEnumerable(Of Term) Implements IListRef.Iterate
            Dim list As IListTerm = Me.GetList(ctx)
            ' Other terms that iterate through IListRef see the same order and reverse settings as
            ' the join.
            Return list.Iterate(ctx, Me.Order, Me.Reverse)
        End Function

#End Region

#Region " Nested Classes "

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("list-join", {"list"}, 0, 1)
                MyBase.RegisterStringTerm("id")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New ListJoin(node)
            End Function

        End Class

#End Region

    End Class

End Namespace
