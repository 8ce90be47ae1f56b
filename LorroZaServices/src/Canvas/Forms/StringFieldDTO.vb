Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents the parameters of a field in a form that stores string values.
  ''' </summary>
  ''' 
  <DataContract(Name := "StringField", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class StringFieldDTO
    Inherits ExtensionFieldDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the field's value, with no separate raw value or format as the numeric fields
    ''' have.
    ''' </summary>
    <DataMember()>
    Public Property Value As String

#End Region

  End Class

End Namespace
