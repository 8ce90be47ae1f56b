Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents parameters that are specific to a field in a form.
  ''' </summary>
  ''' 
  <DataContract(Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public MustInherit Class FormFieldDTO
    Inherits FormElementDTO

#Region " Properties "

    ''' <summary>
    ''' Gets the default text that appears next to the element.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property DefaultLabel As String

    ''' <summary>
    ''' Gets or sets whether the field's form requires a value for this field.
    ''' </summary>
    ''' 
    <DataMember()>
    <Dynamic()>
    Public Property IsRequired() As Boolean

#End Region

  End Class

End Namespace
