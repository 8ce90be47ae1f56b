Imports Newtonsoft.Json

Namespace Serialization

    ''' <summary>
    ''' JSON text of objects and back, with Newtonsoft.Json at its default settings: property names
    ''' are written as declared.
    ''' </summary>
    Public NotInheritable Class JsonNet

        Private Sub New()
        End Sub

        Public Shared Function Encode(value As Object) As String
            Return JsonConvert.SerializeObject(value)
        End Function

        Public Shared Function Decode(Of T)(json As String) As T
            Return JsonConvert.DeserializeObject(Of T)(json)
        End Function

        Public Shared Function Decode(json As String, type As Type) As Object
            Return JsonConvert.DeserializeObject(json, type)
        End Function

    End Class

End Namespace
