Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents a field in a form that has a one-to-one relationship with a user tied to a client.
  ''' </summary>
  ''' 
  <DataContract(Name := "UserField", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class UserFieldDTO
    Inherits ExtensionFieldDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the ID of the field's user reference.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property UserID() As Integer?

    ''' <summary>
    ''' Gets or sets the name of the field's user reference.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property UserName() As String

    ''' <summary>
    ''' Gets or sets the ID of the field's user reference view.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ViewID() As Integer

    ''' <summary>
    ''' Gets or sets the state ID of the field's user reference view.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ViewStateID() As String

#End Region

  End Class

End Namespace
