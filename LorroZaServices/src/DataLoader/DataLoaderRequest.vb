' Serializable request that names a data loader file and carries its raw bytes plus a ValidateOnly
' flag. Only Content carries the NotLogged attribute.
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace DataLoader

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services"), HasNotLogged()>
    Public NotInheritable Class DataLoaderRequest

        <DataMember()>
        Public Property Name() As String

        <DataMember(), NotLogged()>
        Public Property Content As Byte()

        <DataMember()>
        Public Property ValidateOnly As Boolean

    End Class

End Namespace
