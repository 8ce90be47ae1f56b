' Reads the optional "(vars)" sheet of name and value pairs into the task's shared cache. This
' happens during Init, before the tab loaders are set up, and the work is done in validation, so
' import does nothing.
Imports Aspose
Imports Aspose.Cells
Imports LorroZa.Services.DataLoader

Namespace Services.DataLoader
    Friend NotInheritable Class VariableLoader
        Inherits DataLoaderBase

        Private Enum Column
            Name
            Value
        End Enum

        Private Sub New(task As DataLoaderTask, ws As Cells.Worksheet)
            MyBase.New(task, ws)
        End Sub

        ''' <summary>
        ''' A missing "(vars)" sheet is not an error and returns 0. This loader is never registered
        ''' with the task, so it is validated only here.
        ''' </summary>
        Friend Shared Function Init(task As DataLoaderTask) As Integer
            Dim sheet As Cells.Worksheet = task.Workbook.Worksheets("(vars)")
            If sheet Is Nothing OrElse sheet.Type <> SheetType.Worksheet Then
                Return 0
            End If
            Dim loader As VariableLoader = New VariableLoader(task, sheet)
            Return loader.Validate()
        End Function

        Protected Overrides Sub _Import()
        End Sub

        Protected Overrides Sub _Validate()
            For row As Integer = 1 To MaxDataRow
                Dim name_ = GetString(row, Column.Name, False)
                ' Rows with no name or no value are skipped without an error.
                If name_ Is Nothing Then Continue For
                Dim value = GetString(row, Column.Value, False)
                If value Is Nothing Then Continue For
                ' A False result from AddVariable is reported as a duplicate name.
                If Not Task.Cache.AddVariable(name_, value) Then
                    AddError(row, Column.Name, "Variable already defined!")
                End If
            Next
        End Sub
    End Class
End Namespace
