' String dictionary serialized as Attribute entries; the generic helpers key entries by a type's
' full name, so SetValue(Of T) and GetValue(Of T) share one slot.
Imports System.Runtime.Serialization


Namespace Canvas
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Attribute", KeyName:="Key", ValueName:="Value")>
    Public NotInheritable Class AttributesDTO
        Inherits Dictionary(Of String, String)

        Public Overloads Sub Add(items As IDictionary(Of String, String))
            For Each item As KeyValuePair(Of String, String) In items
                ' Indexer assignment overwrites an existing key where Dictionary.Add would throw.
                Me(item.Key) = item.Value
            Next
        End Sub

        Public Function GetValue(Of T)() As String
            Return GetValue(GetType(T).FullName)
        End Function

        Public Function GetValue(key As String) As String
            Dim result As String = Nothing
            ' A missing key leaves result as Nothing, which is returned.
            TryGetValue(key, result)
            Return result
        End Function

        Public Sub SetValue(Of T)(value As String)
            Me(GetType(T).FullName) = value
        End Sub
    End Class
End Namespace
