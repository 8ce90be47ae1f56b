Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents the parameters of a field in a form that stores integer values.
  ''' </summary>
  ''' 
  <DataContract(Name := "Int32Field", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class Int32FieldDTO
    Inherits ExtensionFieldDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the field's column format.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ColumnFormat() As String

    ''' <summary>
    ''' Gets or sets the field's format.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Format() As String

    ''' <summary>
    ''' Gets or sets the field's raw value.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property RawValue() As String

#End Region

  End Class

End Namespace
