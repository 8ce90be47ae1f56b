' Pairs a Long audit ID with its String content. As in AddFileDTO, Content is tagged NotLogged and
' the class carries HasNotLogged.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Rules

  ' Defines the <see cref="AuditContentDTO" />
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
  <HasNotLogged>
  Public NotInheritable Class AuditContentDTO

#Region " Properties "

    <DataMember> _
    Public Property AuditID As Long

    <DataMember> _
    <NotLogged> _
    Public Property Content As String

#End Region

  End Class

End Namespace
