' Remembers the last explorer folder for each entity type as a pair of integer ids, serialized as
' Type/Folder pairs.
Imports System.Runtime.Serialization

Imports Sydatra.Core.Internals
Imports Sydatra.Data.Entities

Namespace Personalization

  <CollectionDataContract(Namespace:="http://schemas.example/v5.2/Core", ItemName:="Item", KeyName:="Type", ValueName:="Folder")>
  Public NotInheritable Class LastViewedFolderMap
    Inherits Dictionary(Of Integer, Integer)

    Public Function GetFolder(ByVal type As EntityType) As Explorer.ExplorerFolder
      If type Is Nothing Then
        Throw New ArgumentNullException("type")
      End If
      Dim folderID As Integer = 0
      ' An unknown type yields Nothing; a known type reloads the folder from its stored id.
      Return If(TryGetValue(type.Id, folderID), Explorer.ExplorerFolder.Load(folderID), Nothing)
    End Function

    Public Sub SetFolder(ByVal folder As Explorer.ExplorerFolder)
      If folder Is Nothing Then
        Throw New ArgumentNullException("folder")
      End If
      ' Assigning through Item replaces an earlier folder for the same type instead of throwing.
      Item(folder.EntityType.Id) = folder.Id
    End Sub

  End Class

End Namespace
