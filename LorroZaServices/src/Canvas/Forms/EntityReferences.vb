Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents the breadcrumb data for an entity.
  ''' </summary>
  ''' 
  <DataContract(Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class EntityReferenceDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the entity's ID, which is not nullable, unlike EntityFieldDTO.EntityID, so an
    ''' unset ID is sent as 0.
    ''' </summary>
    <DataMember()>
    Public Property EntityID As Integer

    <DataMember()>
    Public Property EntityName As String

    <DataMember()>
    Public Property EntityTypeIcon As String

    <DataMember()>
    Public Property EntityTypeName As String

#End Region

  End Class

  ''' <summary>
  ''' Represents a collection of entity references.
  ''' </summary>
  ''' 
  <CollectionDataContract(Namespace := "http://schemas.vendor.example/v5.3.0/services", ItemName := "Entity")>
  Public NotInheritable Class EntityReferences
    Inherits List(Of EntityReferenceDTO)

  End Class

End Namespace
