#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A collection of FormTypeDTO objects.
  ''' </summary>
  <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="Type")> _
  Public NotInheritable Class FormTypeCollection
    Inherits List(Of FormTypeDTO)

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
      ' Items are written as Type elements, and the serializer builds the list through this
      ' constructor on receive.
      MyBase.New()
    End Sub

#End Region

  End Class

End Namespace
