' Serializable data contract that pairs a text string with a Boolean value, and exchanges both as
' data members.
Imports System.Runtime.Serialization

Namespace Canvas
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class BooleanPropertyDTO

        <DataMember>
        Public Property [Text] As String

        <DataMember>
        Public Property [Value] As Boolean
    End Class
End Namespace
