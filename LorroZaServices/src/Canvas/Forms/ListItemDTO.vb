Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents a value in a list.
  ''' </summary>
  ''' 
  <DataContract(Name := "Item", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class ListItemDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the item's ID.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property ID As Integer

    ''' <summary>
    ''' Gets or sets the item's icon.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Icon As String

    ''' <summary>
    ''' Gets or sets the item's label.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Label As String

#End Region

  End Class

End Namespace
