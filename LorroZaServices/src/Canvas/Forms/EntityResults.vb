Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents a collection of entity references.
  ''' </summary>
  ''' 
  <DataContract(Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class EntityResults

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the result count, which is set on its own and is not taken from Entities.Count.
    ''' </summary>
    <DataMember()>
    Public Property Count As Long

    ''' <summary>
    ''' Gets or sets a collection of entity references.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Entities() As New EntityReferences

#End Region

  End Class

End Namespace
