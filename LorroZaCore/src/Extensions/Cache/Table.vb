Namespace Extensions.Cache

    ''' <summary>
    ''' The SQL names of an extension's data tables and its columns, in the extension's column
    ''' order.
    ''' </summary>
    Public NotInheritable Class Table

        ''' <summary>
        ''' Finds columns by ID for GetColumn. If two columns share an ID, the later one replaces
        ''' the earlier here, but both stay in Columns.
        ''' </summary>
        Private ReadOnly _byID As New Dictionary(Of Integer, Column)

        ''' <summary>
        ''' The extension's ID.
        ''' </summary>
        Public ReadOnly Property ID As Integer

        Public ReadOnly Property DatabaseName As String

        Public ReadOnly Property DatabaseNameAudit As String

        Friend ReadOnly Property Columns As IReadOnlyList(Of Column)

        Friend Sub New(ext As Extension)
            Me.ID = ext.Id
            Me.DatabaseName = ext.GetTableName()
            Me.DatabaseNameAudit = ext.GetTableName(True)
            ' Columns keeps the order of ext.Columns, and Column.Create picks each column's class
            ' by its kind.
            Dim cols As New List(Of Column)
            For Each col As ExtensionColumn In ext.Columns
                Dim c As Column = Column.Create(col)
                cols.Add(c)
                _byID(c.ID) = c
            Next
            Me.Columns = cols.AsReadOnly()
        End Sub

        ''' <summary>
        ''' An unknown ID throws KeyNotFoundException naming both the column and the extension, so
        ''' callers never get Nothing.
        ''' </summary>
        Friend Function GetColumn(id As Integer) As Column
            Dim col As Column = Nothing
            If Not _byID.TryGetValue(id, col) Then
                Throw New KeyNotFoundException(String.Format("Column {0} not found in extension {1}.", id, Me.ID))
            End If
            Return col
        End Function

    End Class

End Namespace
