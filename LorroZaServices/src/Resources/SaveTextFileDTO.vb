' Pairs a file ID with new String content. ID is a non-nullable Guid, so it is always serialized,
' even when never set.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources

  ' Defines the <see cref="SaveTextFileDTO" />
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class SaveTextFileDTO

#Region " Properties "

    <DataMember> _
    Public Property ID As Guid

    <DataMember> _
    Public Property Content As String

#End Region

  End Class

End Namespace
