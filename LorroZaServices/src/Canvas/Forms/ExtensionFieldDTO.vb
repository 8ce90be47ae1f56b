Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents parameters that are specific to a field in a form that can be extended.
  ''' </summary>
  ''' 
  <DataContract(Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public MustInherit Class ExtensionFieldDTO
    Inherits FormFieldDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the ID of the field's column.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ColumnID() As Integer

    ''' <summary>
    ''' Gets or sets the custom ID of the field's column.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ColumnCustomID() As String

    ''' <summary>
    ''' Gets or sets whether the field's column is read-only.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ColumnIsReadOnly() As Boolean

    ''' <summary>
    ''' Gets or sets the name of the field's extension.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ExtensionName() As String

    ''' <summary>
    ''' Gets or sets the custom ID of the field's extension.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ExtensionCustomID() As String

    ''' <summary>
    ''' Gets or sets whether the field is read-only.
    ''' </summary>
    ''' 
    <DataMember()>
    <Dynamic()>
    Public Property IsReadOnly() As Boolean

    ''' <summary>
    ''' Gets or sets whether the field is in a batch.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property InBatch() As Boolean

#End Region

  End Class

End Namespace
