Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents the parameters of a field in a form that stores multiple selected values from a list.
  ''' </summary>
  ''' 
  <DataContract(Name := "MultiSelectField", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class MultiSelectFieldDTO
    Inherits ExtensionFieldDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the items the field can choose from.
    ''' </summary>
    <DataMember()>
    Public Property Items() As List(Of ListItemDTO)

    ''' <summary>
    ''' Gets or sets the IDs of the chosen items, which are matched against ListItemDTO IDs.
    ''' </summary>
    <DataMember()>
    Public Property SelectedIDs() As List(Of Integer)

#End Region

  End Class

End Namespace
