' Serializable data contract that carries a byte payload together with the Boolean IsEOF flag.
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Storage
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class PackageDTO

        <DataMember>
        <NotLogged>
        Public Property Content As Byte()

        <DataMember>
        Public Property IsEOF As Boolean
    End Class
End Namespace
