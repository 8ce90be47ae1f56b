' Text counterpart of LoadFileDTO. Content is a String instead of bytes, and it comes with the
' file's ID, name, MIME type, an optional FolderID and a FolderPath string.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources

  ' Defines the <see cref="LoadTextFileDTO" />
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class LoadTextFileDTO

#Region " Properties "

    <DataMember> _
    Public Property ID As Guid

    <DataMember> _
    Public Property Name As String

    <DataMember> _
    Public Property Content As String

    <DataMember> _
    Public Property FolderID As Guid?

    <DataMember> _
    Public Property FolderPath As String

    <DataMember> _
    Public Property MimeType As String

#End Region

  End Class

End Namespace
