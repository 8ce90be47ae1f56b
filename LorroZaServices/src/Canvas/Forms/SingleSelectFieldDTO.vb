Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents the parameters of a field in a form that stores a single selected value from a list.
  ''' </summary>
  ''' 
  <DataContract(Name := "SingleSelectField", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class SingleSelectFieldDTO
    Inherits ExtensionFieldDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the items the field can choose from.
    ''' </summary>
    <DataMember()>
    Public Property Items() As List(Of ListItemDTO)

    ''' <summary>
    ''' Gets or sets the ID of the chosen item; it is nullable, so it may hold no value.
    ''' </summary>
    <DataMember()>
    Public Property SelectedID() As Integer?

#End Region

  End Class

End Namespace
