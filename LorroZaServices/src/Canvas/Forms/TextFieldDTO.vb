Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents the parameters of a field in a form that stores text in two or more lines.
  ''' </summary>
  ''' 
  <DataContract(Name := "TextField", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class TextFieldDTO
    Inherits FormFieldDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the field's context ID.
    ''' </summary>
    <DataMember()>
    Public Property ContextID As String

    ''' <summary>
    ''' Gets or sets whether the field is secured.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property EnforceSecurity As Boolean

    ''' <summary>
    ''' Declared here because TextFieldDTO derives from FormFieldDTO, not ExtensionFieldDTO, which
    ''' carries its own Dynamic IsReadOnly.
    ''' </summary>
    <DataMember()>
    <Dynamic()>
    Public Property IsReadOnly() As Boolean

    ''' <summary>
    ''' Gets or sets the field's value.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Value As String

#End Region

  End Class

End Namespace
