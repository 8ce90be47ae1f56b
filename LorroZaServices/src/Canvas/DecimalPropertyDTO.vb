' Serializable data contract that pairs a text string with an optional Decimal value, which may be
' null.
Imports System.Runtime.Serialization

Namespace Canvas
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class DecimalPropertyDTO

        <DataMember>
        Public Property [Text] As String

        <DataMember>
        Public Property [Value] As Decimal?
    End Class
End Namespace
