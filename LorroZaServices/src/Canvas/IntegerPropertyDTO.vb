' Serializable data contract that pairs a text string with an optional Integer value, which may be
' null.
Imports System.Runtime.Serialization

Namespace Canvas
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class IntegerPropertyDTO

        <DataMember>
        Public Property [Text] As String

        <DataMember>
        Public Property [Value] As Integer?
    End Class
End Namespace
