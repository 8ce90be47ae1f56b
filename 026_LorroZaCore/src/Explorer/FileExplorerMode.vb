Namespace Explorer
  ''' <summary>
  ''' Numbers are set explicitly, so reordering members keeps each one's number.
  ''' </summary>
  Public Enum FileExplorerMode
    FolderRollup = 0
    EntityRollup = 1
    DescendantsRollup = 2
    ListAndDetails = FolderRollup
  End Enum

  Public Enum DoubleClickMode
    OpenEntity = 0
    OpenProperties = 1
    [Default] = OpenEntity
  End Enum
End Namespace
