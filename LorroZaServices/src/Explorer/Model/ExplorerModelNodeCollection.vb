#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A collection of ExplorerModelNodeDTO objects.
  ''' </summary>
  <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="Node")> _
  Public NotInheritable Class ExplorerModelNodeCollection
    Inherits List(Of ExplorerModelNodeDTO)

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
      ' The serializer uses this constructor to build each Nodes list on receive. Items are
      ' written as Node elements.
      MyBase.New()
    End Sub

#End Region

  End Class

End Namespace
