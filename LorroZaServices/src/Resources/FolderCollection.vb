Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources

  ' Defines the <see cref="FolderCollection" />
  <CollectionDataContract(Name:="Folders", Namespace:="http://schemas.example/v5.3.0/services", ItemName:="Folder")>
  Public NotInheritable Class FolderCollection
    Inherits List(Of FolderDTO)

  End Class

End Namespace
