''' <summary>
''' Filters and nested Conditions are joined by OperatorName, AND by default.
''' </summary>
Public Class ConditionUIO
    Public Property Id As String
    Public Property IsEnabled As Boolean = True
    Public Property OperatorName As String = "AND"
    Public Property Filters As New List(Of FilterUIO)
    Public Property Conditions As New List(Of ConditionUIO)
End Class
