Imports System
Namespace Explorer.Model
  ''' <summary>
  ''' Specifies the rollup behavior for the File Explorer.
  ''' </summary>
  Public Enum FileExplorerMode
    ''' <summary>
    ''' Indicates that file entities should be listed within file folders.
    ''' </summary>
    FolderRollup

    ''' <summary>
    ''' Indicates that file entities should roll up into the parent file entity folder; i.e., the entity that owns the file folder.
    ''' </summary>
    EntityRollup

    ''' <summary>
    ''' Indicates that file entities should roll up into their owning file entity.
    ''' </summary>
    DescendantsRollup

    ' The document explorer's names for the rollups: files within this folder and its subfolders,
    ' the entity's files only, and the files of the entity and its descendants.
    Subfolders = FolderRollup
    This = EntityRollup
    All = DescendantsRollup
  End Enum
End Namespace
