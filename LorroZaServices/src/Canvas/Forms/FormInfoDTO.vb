Imports System.Runtime.Serialization
Imports LorroZa.Services.Entities

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents a client data structure that holds information about a form.
  ''' </summary>
  ''' 
  <DataContract(Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class FormInfoDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the document, which starts as Nothing, unlike Properties and Tags.
    ''' </summary>
    <DataMember()>
    Public Property Document As DocumentDTO

    ''' <summary>
    ''' Gets or sets the entity's ID, which is nullable, unlike EntityTypeID, so a form can carry an
    ''' entity type without an entity.
    ''' </summary>
    <DataMember()>
    Public Property EntityID() As Integer?

    <DataMember()>
    Public Property EntityName As String

    <DataMember()>
    Public Property EntityTypeID As Integer

    <DataMember()>
    Public Property EntityTypeName As String

    ''' <summary>
    ''' Represents the properties of an entity.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Properties As New EntityProperties

    <DataMember()>
    Public Property Security As SecurityDTO

    ''' <summary>
    ''' Represents all tags of an entity.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Tags() As New Sydatra.Services.Collections.StringCollection

#End Region

  End Class

End Namespace
