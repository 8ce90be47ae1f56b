Namespace Extensions.Cache

    ''' <summary>
    ''' What the extension data access needs of an extension column: its ID, its SQL name and how
    ''' its values are converted and bound. Columns whose values need more than the plain value
    ''' (entity, single-select list and user columns) derive from this.
    ''' </summary>
    Public Class Column

        Friend ReadOnly Property ID As Integer
        Friend ReadOnly Property DatabaseName As String
        Friend ReadOnly Property Label As String
        Friend ReadOnly Property Column As ExtensionColumn

        Friend Sub New(col As ExtensionColumn)
            Me.Column = col
            Me.ID = col.Id
            Me.DatabaseName = col.GetColumnName()
            Me.Label = col.Name
        End Sub

        ''' <summary>
        ''' The value as stored, from the value given by a caller (as the column converts it).
        ''' </summary>
        Friend Overridable Function ImportObject(obj As Object) As Object
            Return Me.Column.ImportObject(obj)
        End Function

        ''' <summary>
        ''' The value for a caller, from the value as stored.
        ''' </summary>
        Friend Overridable Function ExportObject(obj As Object) As Object
            Return obj
        End Function

        Friend Overridable Sub SetParameter(q As NHibernate.IQuery, name As String, obj As Object)
            Me.Column.SetParameter(q, name, obj)
        End Sub

        Friend Overridable Function IsEqual(value As Object, other As Object) As Boolean
            Return Object.Equals(value, other)
        End Function

        ''' <summary>
        ''' The column for the extension column, by its kind.
        ''' </summary>
        Friend Shared Function Create(col As ExtensionColumn) As Column
            If TypeOf col Is EntityColumn Then Return New ColumnEntity(DirectCast(col, EntityColumn))
            If TypeOf col Is SingleSelectListColumn Then Return New ColumnSingleSelect(DirectCast(col, SingleSelectListColumn))
            If TypeOf col Is UserColumn Then Return New ColumnUser(DirectCast(col, UserColumn))
            Return New Column(col)
        End Function

    End Class

End Namespace
