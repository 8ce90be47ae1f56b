Imports LorroZa.Core.Queries

Namespace Views
Public Class GridColumnTags
    Inherits GridColumnBasic
    Public Sub New(viewColumn As ViewDesignColumn, queryColumn As QueryColumn)
        MyBase.New(viewColumn, queryColumn)
        ' Builds a client-side template expression, so each rendered row passes this column's Id
        ' and that row's data to the Tags formatter.
        Me.Template = $"#= PDJS.Shared.UI.Controls.GridColumnFormat.Tags({queryColumn.Id}, data) #"
    End Sub
End Class
End Namespace
