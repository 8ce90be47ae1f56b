Namespace Explorer
  ''' <summary>
  ''' Numbers are set explicitly, so reordering members keeps each one's number.
  ''' </summary>
  Public Enum FileExplorerMode
    FolderRollup = 0
    EntityRollup = 1
    DescendantsRollup = 2
    ListAndDetails = FolderRollup
    ' The explorer's names for the rollups: the entity's files within this folder and its
    ' subfolders, all of the entity's files, and the files of the entity and its descendants.
    EntityAndFolder = FolderRollup
    EntityOnly = EntityRollup
    EntityAndDescendants = DescendantsRollup
  End Enum

  Public Enum DoubleClickMode
    OpenEntity = 0
    OpenProperties = 1
    [Default] = OpenEntity
  End Enum
End Namespace
