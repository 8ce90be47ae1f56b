' Carries a new file's name, its raw bytes and an optional FolderID. Content alone is tagged
' NotLogged, and the class carries HasNotLogged.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources

  ' Defines the <see cref="AddFileDTO" />
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
  <HasNotLogged>
  Public NotInheritable Class AddFileDTO

#Region " Properties "

    <DataMember> _
    Public Property FolderID As Guid?

    <DataMember> _
    Public Property Name As String

    <DataMember> _
    <NotLogged> _
    Public Property Content As Byte()

#End Region

  End Class

End Namespace
