' Holds tabular query output as a column list plus rows of object arrays, matched to the columns
' by position. It can offer those rows as id-keyed dictionaries or transpose them in place.
' Query.Execute builds it and wraps single-column values into one-element arrays, so every row has
' the same shape.
Namespace Queries
	''' <summary>
	''' Represents the result of the execution of a query.
	''' </summary>
    Public NotInheritable Class QueryResult

        Private _cols As IList(Of QueryColumn)
        Private _rows As IList(Of Object())

        Public Property Columns As IList(Of QueryColumn)
            Get
                Return _cols
            End Get
            Private Set(value As IList(Of QueryColumn))
                _cols = value
            End Set
        End Property

        Public Property Rows As IList(Of Object())
            Get
                Return _rows
            End Get
            Private Set(value As IList(Of Object()))
                _rows = value
            End Set
        End Property

        Friend Sub New(cols As IList(Of QueryColumn), rows As IList(Of Object()))

            Me.Columns = cols
            Me.Rows = rows

        End Sub

        ''' <summary>
        ''' Value i of the row is stored under column i's id; when a column id repeats, the later
        ''' column's value wins.
        ''' </summary>
        Public Function GetRow(rowIndex As Integer) As IDictionary(Of String, Object)

            Dim map As New Dictionary(Of String, Object)
            For i As Integer = 0 To Columns.Count - 1
                map(Columns(i).Id) = Rows(rowIndex)(i)
            Next
            Return map

        End Function

        Public Function GetRows() As IList(Of IDictionary(Of String, Object))

            Dim lst As New List(Of IDictionary(Of String, Object))
            For i As Integer = 0 To Rows.Count - 1
                lst.Add(GetRow(i))
            Next
            Return lst

        End Function

        Public Sub Pivot()

            Me.Rows = Pivot(Me.Rows)

        End Sub

        ''' <summary>
        ''' Transposes rows and columns, so 2 rows of 3 values become 3 rows of 2 values, with
        ''' trgt(col)(row) = src(row)(col). The width comes from the first row, so every row must be
        ''' at least that long. An empty list is returned unchanged.
        ''' </summary>
        Private Shared Function Pivot(src As IList(Of Object())) As IList(Of Object())

            If src.Count = 0 Then
                Return src
            End If

            Dim lastRow As Integer = src.Count - 1
            Dim lastCol As Integer = src(0).Length - 1
            Dim trgt As New List(Of Object())
            For i As Integer = 0 To lastCol
                trgt.Add(New Object(lastRow) {})
            Next
            For row As Integer = 0 To lastRow
                For col As Integer = 0 To lastCol
                    trgt(col)(row) = src(row)(col)
                Next
            Next
            Return trgt

        End Function

    End Class

End Namespace
