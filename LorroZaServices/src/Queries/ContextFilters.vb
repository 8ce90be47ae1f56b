Namespace Queries

  ''' <summary>
  ''' Defines filters used to isolate results without the use of parameters.
  ''' </summary>
  Public NotInheritable Class ContextFilters

    ''' <summary>
    ''' Defines filters used to return Entities based on the Entity context.
    ''' </summary>
    Public NotInheritable Class Entity
      ''' <summary>
      ''' Entity and File use the same strings for EntityOnly, EntityAndDescendants and
      ''' DescendantsOnly. The value alone does not say which kind of filter was meant; that depends
      ''' on the query that receives it.
      ''' </summary>
      Public Const EntityOnly As String = "EntityOnly"

      ''' <summary>
      ''' Contextual filter indicating that X and all descendant relationships should be returned.
      ''' </summary>
      Public Const EntityAndDescendants As String = "EntityAndDescendants"

      Public Const DescendantsOnly As String = "DescendantsOnly"

      ''' <summary>
      ''' Defines the "entityId" parameter required by the manual queries within the NotesDao.
      ''' </summary>
      Public Const [EntityID] As String = "entityId"

      ''' <summary>
      ''' This class holds constants only. VB Const values are copied into calling assemblies at
      ''' compile time, so changing any value in ContextFilters needs those assemblies rebuilt.
      ''' </summary>
      Private Sub New()
      End Sub
    End Class

    ''' <summary>
    ''' Defines filters used to return Folders and Files within based on the Entity or Folder context.
    ''' </summary>
    Public NotInheritable Class File
      ''' <summary>
      ''' Contextual filter indicating that all Files of X should be returned.
      ''' </summary>
      Public Const EntityOnly As String = "EntityOnly"

      ''' <summary>
      ''' Contextual filter indicating that all Files of X and it's descendants should be returned. 
      ''' </summary>
      Public Const EntityAndDescendants As String = "EntityAndDescendants"

      ''' <summary>
      ''' Contextual filter indicating that all Files of X's descendants should be returned.
      ''' </summary>
      Public Const DescendantsOnly As String = "DescendantsOnly"

      ''' <summary>
      ''' Contextual filter indicating that all Folders of X should be returned.
      ''' </summary>
      Public Const FolderOnly As String = "FolderOnly"

      ''' <summary>
      ''' Contextual filter indicating that all Folders of X and it's descendants should be returned. 
      ''' </summary>
      Public Const FolderAndDescendants As String = "FolderAndDescendants"

      ''' <summary>
      ''' Defines the "entityId", identifier within the Where criterion required by the manual queries within the NotesDao.
      ''' </summary>
      Public Const [EntityID] As String = "entityId"

      ''' <summary>
      ''' Defines the "folderId", identifier within the Where criterion required by the manual queries within the NotesDao.
      ''' </summary>
      Public Const [FolderID] As String = "folderId"

      Private Sub New()
      End Sub
    End Class

    ''' <summary>
    ''' Defines filters used to return DocType based upon the assignment required by the context.
    ''' </summary>
    Public NotInheritable Class DocType
      ''' <summary>
      ''' Contextual filter indicating that only DocTypes that are not currently assigned to X should be returned.
      ''' </summary>
      Public Const AssignableOnly As String = "AssignableOnly"

      ''' <summary>
      ''' Contextual filter indicating that only DocTypes assigned to the Entity Type of X should be returned.
      ''' </summary>
      Public Const EntityTypeOnly As String = "EntityTypeOnly"

      ''' <summary>
      ''' Defines the "entityTypeId", required by the manual queries within the ClustersDao.
      ''' </summary>
      Public Const [EntityTypeID] As String = "entityTypeId"

      Private Sub New()
      End Sub
    End Class

    ''' <summary>
    ''' ParentsOnly carries the string "ParentFilter", not its own name. Code that matches on the
    ''' string has to use that value.
    ''' </summary>
    Public NotInheritable Class Parent
      ''' <summary>
      ''' Contextual filter indicating that only ChildTypes that may have X as Parent should be returned.
      ''' </summary>
      Public Const ParentsOnly As String = "ParentFilter"

      ''' <summary>
      ''' Defines the "childTypeIds", identifier within the Where criterion required by the manual queries within the ClustersDao.
      ''' </summary>
      Public Const [ChildTypeIDs] As String = "childTypeIds"

      Private Sub New()
      End Sub
    End Class

    ''' <summary>
    ''' Defines filters used to return Identities.
    ''' </summary>
    Public NotInheritable Class Identity

      ''' <summary>
      ''' Contextual filter indicating that only active users should be returned.
      ''' </summary>
      Public Const ActiveOnly As String = "ActiveOnly"

      ''' <summary>
      ''' Contextual filter indicating that only those that are NOT EVERYONE should be returned.
      ''' </summary>
      Public Const ExcludeEveryone As String = "ExcludeEveryone"

      ''' <summary>
      ''' Contextual filter indicating that non administrator identities are returned.
      ''' </summary>
      Public Const ExcludeAllAdmins As String = "ExcludeAllAdmins"

      Private Sub New()
      End Sub
    End Class

    ''' <summary>
    ''' This class defines no filter values, only the Content identifier. Like the other nested
    ''' classes, it holds constants only and cannot be instantiated.
    ''' </summary>
    Public NotInheritable Class RuleScript
      ''' <summary>
      ''' Defines the "Content" identifier within the Where criterion required by the manual queries within the ConfigService.
      ''' </summary>
      Public Const Content As String = "Content"

      Private Sub New()
      End Sub
    End Class

    ''' <summary>
    ''' Hiding the constructor to prevent any other type of instantiation.
    ''' </summary>
    Private Sub New()
    End Sub

  End Class

End Namespace
