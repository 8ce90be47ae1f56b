' Serializes one ancestor of an entity under the contract name Ancestor; EntityProperties
' registers List(Of AncestorDTO) as a known type so ancestor lists can be dictionary values.
Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents an ancestor of an entity.
  ''' </summary>
  ''' 
  <DataContract(Name := "Ancestor", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class AncestorDTO

#Region " Properties "

    ''' <summary>
    ''' Not nullable, so a missing ID deserializes as 0.
    ''' </summary>
    <DataMember()>
    Public Property ID As Integer

    <DataMember()>
    Public Property Name As String

    <DataMember()>
    Public Property TypeIcon As String

    <DataMember()>
    Public Property TypeName As String

#End Region

  End Class

End Namespace
