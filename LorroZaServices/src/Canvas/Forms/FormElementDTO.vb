Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents a part of a form that is used as a means to gather, display, or modify information.
  ''' </summary>
  ''' 
  <DataContract(Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public MustInherit Class FormElementDTO
    Inherits ElementDTO

#Region " Properties "

    ''' <summary>
    ''' Gets the ID of the parent form of this element.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property FormID As String

    ''' <summary>
    ''' Gets or sets the text that appears next to the element.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Label As String

    ''' <summary>
    ''' Gets or sets the tooltip that appears when the element label is hovered over.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Tooltip As String

    ''' <summary>
    ''' Gets or sets whether to allow interaction with the element.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property IsDisabled As Boolean

#End Region

  End Class

End Namespace
