' Returns a file's name, raw bytes, MIME type and an IsDynamic flag. Content is the only member
' tagged NotLogged, and the class carries HasNotLogged.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources

  ' Defines the <see cref="LoadFileDTO" />
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
  <HasNotLogged>
  Public NotInheritable Class LoadFileDTO

#Region " Properties "

    <DataMember> _
    Public Property Name As String

    <DataMember> _
    <NotLogged> _
    Public Property Content As Byte()

    <DataMember> _
    Public Property IsDynamic As Boolean

    <DataMember> _
    Public Property MimeType As String

#End Region

  End Class

End Namespace
