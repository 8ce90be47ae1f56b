' Holds a chart field's identifiers and display names for its column and optional scalar function,
' as plain settable properties.
Namespace Charts
    Public Class Field

#Region " Public Properties "

        Public Property ID As String

        Public Property Name As String

        Public Property ColumnId As String

        Public Property ColumnName As String

        Public Property ScalarFunctionId As String

        Public Property ScalarFunctionName As String

#End Region

    End Class
End Namespace
