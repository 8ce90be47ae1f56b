' Builds ORDER BY terms for a query. Each term's SQL comes from its column's ORDER BY SQL, or its
' column SQL when that is Nothing, wrapped by the term's functions, with " DESC" added only for
' descending order. The collection keeps terms in the order they were added. It skips any term
' whose key matches one it already holds.
Namespace Queries

    ''' <summary>
    ''' Represents an ORDER BY expression.
    ''' </summary>
    Public NotInheritable Class OrderByExpression

        Inherits ColumnExpression

        Friend Sub New(dir As OrderDirection, col As QueryColumn, ParamArray funcs() As QueryFunction)
            MyBase.New(col, funcs)
            Me._Direction = dir
        End Sub


#Region " Direction "
        Public ReadOnly Property Direction As OrderDirection
#End Region


        ''' <summary>
        ''' Same text as ToSQL but without the direction. Two terms that differ only in
        ''' Ascending/Descending therefore share a key, and the first one added wins.
        ''' </summary>
        Friend Function ToKey() As String
            Return QueryFunction.ToSQL(If(Me.Column.OrderBySQL, Me.Column.ColumnSQL), Me.Functions)
        End Function

        Friend Overrides Function ToSQL() As String
            Dim sql As String = QueryFunction.ToSQL(If(Me.Column.OrderBySQL, Me.Column.ColumnSQL), Me.Functions)

            If Me.Direction = OrderDirection.Descending Then
                sql &= " DESC"
            End If

            Return sql
        End Function

    End Class


    ''' <summary>
    ''' Represents an ORDER BY expression collection.
    ''' </summary>
    Public NotInheritable Class OrderByExpressionCollection

        Implements IEnumerable(Of OrderByExpression)

        Private ReadOnly _itemList As New List(Of OrderByExpression)
        Private ReadOnly _itemSet As New HashSet(Of String)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Me._itemList.Count
            End Get
        End Property

        ''' <summary>
        ''' The new item is returned even when its key is already present and the item is not
        ''' stored, so callers cannot tell from the result whether it was kept.
        ''' </summary>
        Public Function Add(dir As OrderDirection, col As QueryColumn, ParamArray funcs() As QueryFunction) As OrderByExpression
            Dim item As New OrderByExpression(dir, col, funcs)
            Dim key As String = item.ToKey

            If Not Me._itemSet.Contains(key) Then
                Me._itemList.Add(item)
                Me._itemSet.Add(key)
            End If

            Return item
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator(Of OrderByExpression) Implements IEnumerable(Of OrderByExpression).GetEnumerator
            Return Me._itemList.GetEnumerator
        End Function

        Private Function IEnumerable_GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return DirectCast(Me, IEnumerable(Of OrderByExpression)).GetEnumerator
        End Function

    End Class

End Namespace
