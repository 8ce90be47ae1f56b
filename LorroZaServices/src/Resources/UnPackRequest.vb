' Uploads a packed file by name and bytes under an optional RootID. The byte Content is tagged
' NotLogged, and the class carries HasNotLogged.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  <HasNotLogged>
  Public NotInheritable Class UnPackRequest

#Region " Properties "
    <DataMember>
    Public Property RootID As Guid?


    <DataMember>
    Public Property FileName As String

    <DataMember>
    <NotLogged>
    Public Property Content As Byte()

#End Region

  End Class
End Namespace
