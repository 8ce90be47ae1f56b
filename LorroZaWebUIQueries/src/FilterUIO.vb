''' <summary>
''' Holds the state of one query filter as the editors read and write it. Value is the raw filter
''' value and Verse its readable text, while the other properties identify the column, scalar
''' function, operator and auto value.
''' </summary>
Public Class FilterUIO
    Public Property Id As String
    Public Property AutoValueId As String
    Public Property AutoValueName As String
    Public Property ColumnId As String
    Public Property ColumnName As String
    Public Property ScalarFunctionId As String
    Public Property ScalarFunctionName As String
    Public Property IsEnabled As Boolean
    Public Property OperatorId As Integer = 0
    Public Property OperatorName As String
    Public Property UseAutoValue As Boolean
    Public Property Value As Object
    Public Property Verse As String
End Class
