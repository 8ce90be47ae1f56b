Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents a field in a form that has a one-to-one relationship with another entity.
  ''' </summary>
  ''' 
  <DataContract(Name := "EntityField", Namespace := "http://schemas.vendor.example/v5.3.0/services")> _
  Public NotInheritable Class EntityFieldDTO
    Inherits ExtensionFieldDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the ID of the field's entity reference.
    ''' </summary>
    ''' 
    <DataMember()> _
    Public Property EntityID() As Integer?

    ''' <summary>
    ''' Gets or sets the name of the field's entity reference.
    ''' </summary>
    ''' 
    <DataMember()> _
    Public Property EntityName() As String

    ''' <summary>
    ''' Gets or sets the icon of the field's entity reference.
    ''' </summary>
    ''' 
    <DataMember()> _
    Public Property EntityTypeIcon() As String

    ''' <summary>
    ''' Gets or sets the name of the type of the field's entity reference.
    ''' </summary>
    ''' 
    <DataMember()> _
    Public Property EntityTypeName() As String

    ''' <summary>
    ''' Gets or sets the ID of the field's entity reference view.
    ''' </summary>
    ''' 
    <DataMember()> _
    Public Property ViewID() As Integer

    ''' <summary>
    ''' Gets or sets the state ID of the field's entity reference view.
    ''' </summary>
    ''' 
    <DataMember()> _
    Public Property ViewStateID() As String

#End Region

  End Class

End Namespace
