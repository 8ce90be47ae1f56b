#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A collection of FolderReferenceDTO objects.
  ''' </summary>
  <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="Folder")> _
  Public NotInheritable Class FolderReferenceCollection
    Inherits List(Of FolderReferenceDTO)

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
      ' The serializer creates the collection through this parameterless constructor when it reads
      ' a message, so it must stay.
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Constructor for loading with items.
    ''' </summary>
    Public Sub New(items As IEnumerable(Of FolderReferenceDTO))
      ' Items are copied into the new list. Passing Nothing throws ArgumentNullException.
      MyBase.New(items)
    End Sub

#End Region

  End Class

End Namespace
