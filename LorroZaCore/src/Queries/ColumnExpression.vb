' Models a query column together with the chain of functions applied to it, plus a collection of
' such expressions. Each expression works out once, at construction, whether any of its functions
' aggregates. The collection folds that result into its own HasAggregates flag as expressions are
' added. SQL text comes from QueryFunction.ToSQL, which wraps the column's SQL with the functions,
' and the collection can look expressions up by column Id.
Namespace Queries

    ''' <summary>
    ''' Represents a SELECT-query 'column', which, may be a 'column' 
    ''' used directly in the SELECT-query, as well as a column appearing
    ''' in a GROUP-BY SQL clause.
    ''' </summary>
    ''' 
    Public Class ColumnExpression

#Region " Properties "

        Public ReadOnly Property Column As QueryColumn

        Public ReadOnly Property Functions As IEnumerable(Of QueryFunction)

        ''' <summary>
        ''' Fixed at construction, because Column and Functions cannot change afterwards.
        ''' </summary>
        Public ReadOnly Property IsAggregated As Boolean

#End Region

#Region " Constructors "

        Friend Sub New(col As QueryColumn, ParamArray funcs As QueryFunction())
            If (col Is Nothing) Then Throw New ArgumentNullException("col")
            Column = col
            Functions = QueryFunction.ToList(funcs)
            IsAggregated = HasAggregates()
        End Sub

#End Region

#Region " Methods (internal) "

        ''' <summary>
        ''' A copy over the same column and functions.
        ''' </summary>
        Friend Function Clone() As ColumnExpression
            ' Builds a new expression from a fresh array of the same functions, so IsAggregated is
            ' recomputed rather than copied.
            Return New ColumnExpression(Me.Column, Me.Functions.ToArray())
        End Function

        ''' <summary>
        ''' Overridable so that derived expressions can render different SQL.
        ''' </summary>
        Friend Overridable Function ToSQL() As String
            Return QueryFunction.ToSQL(Column.ColumnSQL, Functions)
        End Function

#End Region

#Region " Helper Functions* "

        ''' <summary>
        ''' Returns True as soon as one function reports IsAggregate; an empty function list gives
        ''' False.
        ''' </summary>
        Private Function HasAggregates() As Boolean
            For Each fn In Functions
                If fn.IsAggregate Then Return True
            Next
            Return False
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Encapsulates a set of <see cref="ColumnExpression">column expressions</see>.
    ''' </summary>
    ''' 
    ''' <remarks>Each expression is defined by 1 parent 
    ''' <see cref="QueryColumn">column</see> together with 0, 1, or more appended
    ''' <see cref="QueryFunction">functions</see></remarks>
    ''' 
    Public NotInheritable Class ColumnExpressionCollection
        Implements IEnumerable(Of ColumnExpression)

#Region " Private Fields "

        Private ReadOnly _items As New List(Of ColumnExpression)
        ''' <summary>
        ''' Only ever switches to True. The collection has no removal, so the flag stays accurate
        ''' for its contents.
        ''' </summary>
        Private _hasAggregates As Boolean = False

#End Region

#Region " Properties "

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property HasAggregates As Boolean
            Get
                Return _hasAggregates
            End Get
        End Property

#End Region

#Region " Constructors "

        Friend Sub New()

        End Sub

#End Region

#Region " Methods (public) "

        ''' <summary>
        ''' Wraps the column and functions in a ColumnExpression; a Nothing column makes that
        ''' constructor throw ArgumentNullException.
        ''' </summary>
        Public Overloads Sub Add(col As QueryColumn, ParamArray funcs As QueryFunction())
            Add(New ColumnExpression(col, funcs))
        End Sub

        Friend Overloads Sub Add(exp As ColumnExpression)
            _items.Add(exp)
            If (exp.IsAggregated) Then
                _hasAggregates = True
            End If
        End Sub

        ''' <summary>
        ''' Matches on column Id, not on the instance, so a different QueryColumn object with the
        ''' same Id counts as present.
        ''' </summary>
        Public Function Contains(col As QueryColumn) As Boolean
            For Each exp In _items
                If (exp.Column.Id = col.Id) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the position of the first expression whose column Id equals colId, or -1 if
        ''' there is none. For columns A, B, A and the id "A", it returns 0.
        ''' </summary>
        Public Function IndexOf(colId As String) As Integer
            Dim index As Integer = 0
            For Each exp In _items
                If exp.Column.Id.Equals(colId) Then Return index
                index += 1
            Next
            Return -1
        End Function

#End Region

#Region " Interface Implementations "

        Public Function GetEnumerator() As IEnumerator(Of ColumnExpression) Implements IEnumerable(Of ColumnExpression).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

    End Class

End Namespace
