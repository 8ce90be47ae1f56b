' Holds script text alone. Content is tagged NotLogged, and the class carries HasNotLogged.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Rules

  ' Defines the <see cref="ScriptContentDTO" />
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
  <HasNotLogged>
  Public NotInheritable Class ScriptContentDTO

#Region " Properties "

    <DataMember> _
    <NotLogged> _
    Public Property Content As String

#End Region

  End Class

End Namespace
