''' <summary>
''' One untyped report value paired with a string naming its type.
''' </summary>
Public Class ReportValueUIO
    Public Property value As Object
    Public Property valueType As String
End Class
