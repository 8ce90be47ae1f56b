' Term that stands either for a whole list or for one item of it, depending on whether an index
' sub-term was given. The constructor only records how to find the list and the index. Every
' accessor then resolves the list through the context again and evaluates the index again. It
' forwards to the item-level IListTerm method when there is an index, and to the list's own term
' method when there is not. Members are implemented privately, so they can be reached only through
' the Term interface.
Imports Sydatra.Rules.Internals

Namespace Library
    Friend NotInheritable Class ListItem
        Implements Term

#Region " Local Members "

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly IndexTerm As Term

#End Region

#Region " Constructor "

        Private Sub New(ByVal node As TreeNode)
            Me._Node = node
            ' Counts the sub-terms to skip: when an id term is present, the index is the sub-term
            ' after it, otherwise it is the first one.
            Dim offset As Integer = 0
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then
                Me.ID = node.GetID
            Else
                offset += 1
            End If
            ' With no sub-term beyond the id, IndexTerm stays Nothing and every accessor works on
            ' the whole list.
            If node.SubTerms.Count > offset Then Me.IndexTerm = node.SubTerms(offset)
        End Sub

#End Region

#Region " Term Implementation "

        Private ReadOnly Property Node As TreeNode Implements Term.Node
            Get
                Return Me._Node
            End Get
        End Property
        Private ReadOnly _Node As TreeNode

        Private ReadOnly Property Keyword As String Implements Term.Keyword
            Get
                Return Me.Node.Keyword
            End Get
        End Property

        Private Sub AssignTo(ByVal ctx As Context, ByVal that As Term) Implements Term.AssignTo
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            If index.HasValue Then
                list.AssignItemTo(ctx, index.Value, that)
            Else
                ' Without an index, the assignment goes to the list as a whole rather than to one
                ' item.
                list.AssignTo(ctx, that)
            End If
        End Sub

        Private Function CompareTo(ByVal ctx As Context, ByVal that As Term, ByVal ignoreCase As Boolean) As Integer? Implements Term.CompareTo
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            If index.HasValue Then
                ' For a BooleanList, an out-of-range index raises a RuleException here, while an
                ' empty other value gives Nothing.
                Return list.CompareItemTo(ctx, index.Value, that, ignoreCase)
            End If
            Return list.CompareTo(ctx, that, ignoreCase)
        End Function

        Private Function GetDataType(ByVal ctx As Context) As DataType Implements Term.GetDataType
            ' The data type comes from the list alone; any index is not consulted.
            Return Me.GetList(ctx).GetDataType(ctx)
        End Function

        Private Function GetBoolean(ByVal ctx As Context) As Boolean? Implements Term.GetBoolean
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            ' An index term that evaluates to Nothing raises before any item is read.
            If index.HasValue Then Return list.GetBooleanItem(ctx, index.Value)
            Return list.GetBoolean(ctx)
        End Function

        Private Function GetDate(ByVal ctx As Context) As Date? Implements Term.GetDate
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            ' For a BooleanList, the item path always throws, since Booleans do not convert to
            ' dates.
            If index.HasValue Then Return list.GetDateItem(ctx, index.Value)
            Return list.GetDate(ctx)
        End Function

        Private Function GetDecimal(ByVal ctx As Context) As Decimal? Implements Term.GetDecimal
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            ' For a BooleanList, True reads as 1 and False as 0 on this path and on the Integer
            ' and Long paths.
            If index.HasValue Then Return list.GetDecimalItem(ctx, index.Value)
            Return list.GetDecimal(ctx)
        End Function

        Private Function GetInteger(ByVal ctx As Context) As Integer? Implements Term.GetInteger
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            If index.HasValue Then Return list.GetIntegerItem(ctx, index.Value)
            Return list.GetInteger(ctx)
        End Function

        Private Function GetLong(ByVal ctx As Context) As Long? Implements Term.GetLong
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            If index.HasValue Then Return list.GetLongItem(ctx, index.Value)
            Return list.GetLong(ctx)
        End Function

        Private Function GetString(ByVal ctx As Context) As String Implements Term.GetString
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            If index.HasValue Then Return list.GetStringItem(ctx, index.Value)
            Return list.GetString(ctx)
        End Function

        Private Function GetValue(ByVal ctx As Context) As Object Implements Term.GetValue
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            If index.HasValue Then Return list.GetItemValue(ctx, index.Value)
            Return list.GetValue(ctx)
        End Function

        Private Function HasValue(ByVal ctx As Context) As Boolean Implements Term.HasValue
            Dim list As IListTerm = Me.GetList(ctx)
            Dim index As Integer? = Me.GetIndex(ctx)
            ' Unlike the getters, a BooleanList answers False here for an out-of-range index
            ' instead of throwing, which lets a caller test an index before reading it.
            If index.HasValue Then Return list.ItemHasValue(ctx, index.Value)
            Return list.HasValue(ctx)
        End Function

#End Region

#Region " Private Members "

        Private Function GetList(ByVal ctx As Context) As IListTerm
            ' The list is resolved on every call, so the term follows whatever list the context
            ' holds under the id at that moment.
            Return ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
        End Function

        Private Function GetIndex(ByVal ctx As Context) As Integer?
            If Me.IndexTerm IsNot Nothing Then
                ' An index term that evaluates to Nothing is an error, not a fallback to the whole
                ' list; only a missing index term selects the whole-list path.
                Dim result As Integer? = Me.IndexTerm.GetInteger(ctx)
                If result.HasValue Then
                    Return result
                Else
                    Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INDEX_REQUIRED)
                End If
            End If
            Return Nothing
        End Function

#End Region

#Region " Nested Classes "

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("list-item", 0, 2)
                MyBase.RegisterStringTerm("id", 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New ListItem(node)
            End Function

        End Class

#End Region

    End Class

End Namespace
