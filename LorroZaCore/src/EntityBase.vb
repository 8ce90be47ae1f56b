' Base for every stored entity. It tracks status, icon, name with its prior value, tags, type,
' access list and process assignments, and it links entities into a tree through a parent ID.
' Parent links are kept in step through the Components collection, which sets or clears the
' child's ParentID, while GetParent loads the parent by that ID on each call. Deleting raises the
' shared PreDelete event, detaches the entity from its parent's Components, and then hands over to
' the base Delete. Counts, descendant IDs and lookups come from named queries through GetQuery.
Imports System.ComponentModel

Imports Sydatra
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Collections
Imports Sydatra.Data.Entities
Imports Sydatra.Logging

Imports LorroZa.Core.Processes
Imports LorroZa.Core.Security
Imports LorroZa.Core.Tags

''' <summary>
''' Represents any instance of data in the application.
''' </summary>
'''
Public MustInherit Class EntityBase
  Inherits ElementBase(Of EntityBase, Int32)

  Public Overridable Property HasParentChanged As Boolean
  Public Overridable Property PreviousParentID As Integer?

  <Auditable()>
  Public Overridable Property Status As EntityStatus

  Private _icon As String

  <Auditable()>
  Public Overridable Property Icon As String
    Get
      ' Blank or whitespace icons read as Nothing, so GetIcon can test one case before it falls
      ' back to the type icon.
      If String.IsNullOrWhiteSpace(Me._icon) Then Return Nothing
      Return Me._icon
    End Get
    Set(value As String)
      If String.IsNullOrWhiteSpace(value) Then
        Me._icon = Nothing
      Else
        Me._icon = value
      End If
    End Set
  End Property

  <Auditable()>
  Public Overrides Property Name As String
    Get
      Return MyBase.Name
    End Get
    Set(value As String)
      ' The old name is captured before the base name changes, so after renaming "A" to "B",
      ' PreviousName gives "A". The constructor's assignment also passes through here.
      Me.PreviousName = MyBase.Name
      MyBase.Name = value
    End Set
  End Property

  Private _previousName As String
  Public Overridable Property PreviousName As String
    Get
      ' When no previous name is stored, this falls back to the current name, so a caller that
      ' compares the two sees no rename.
      Return If(Me._previousName, Me.Name)
    End Get
    Protected Set(value As String)
      Me._previousName = value
    End Set
  End Property

  ''' <summary>
  ''' Gets whether or not the EntityBase instance is considered
  ''' active or not. This property is read-only.
  ''' </summary>
  ''' <value><c>true</c> if this instance is active, <c>false</c> otherwise.</value>
  '''
  Public Overridable ReadOnly Property IsActive As Boolean
    Get
      Return Me.Status = EntityStatus.Active
    End Get
  End Property

  ''' <summary>
  ''' Gets whether or not the EntityBase instance is considered
  ''' inactive or not. This property is read-only.
  ''' </summary>
  ''' <value><c>true</c> if this instance is in-active, <c>false</c> otherwise.</value>
  '''
  Public Overridable ReadOnly Property InActive As Boolean
    Get
      Return Me.Status = EntityStatus.Inactive OrElse Me.Status = EntityStatus.AncestorInactive
    End Get
  End Property

  ''' <summary>
  ''' Gets whether or not the EntityBase instance is considered
  ''' inside the Recycle Bin or not. This property is read-only.
  ''' </summary>
  ''' <value><c>true</c> if this instance is inside the Recycle Bin, <c>false</c> otherwise.</value>
  '''
  Public Overridable ReadOnly Property InRecycleBin As Boolean
    Get
      Return Me.Status = EntityStatus.RecycleBin OrElse Me.Status = EntityStatus.AncestorRecycleBin
    End Get
  End Property

  Private _tags As TagSet

  Public Overridable Property Tags As TagSet
    Get
      ' The set is created on demand, so reading Tags never yields Nothing, even after the setter
      ' stored Nothing.
      If Me._tags Is Nothing Then Me._tags = New TagSet()
      Return Me._tags
    End Get
    Protected Set(value As TagSet)
      Me._tags = value
    End Set
  End Property

  <Auditable("tags")>
  Protected Overridable Property TagsCSV As String
    Get
      ' This is the text form of Tags. Reading formats the set, and writing parses the text into a
      ' new TagSet that replaces the old one rather than merging with it.
      Return TagSet.Format(Me.Tags)
    End Get
    Set(value As String)
      Me.Tags = TagSet.Parse(value)
    End Set
  End Property

  Private _type As EntityType

  <Auditable("entityTypeID")>
  Public Overridable Property Type As EntityType
    Get
      Return Me._type
    End Get
    Protected Set(value As EntityType)
      Me._type = value
    End Set
  End Property

  Public Overridable Property Components As EntityCollection
    Get
      Return Me._components
    End Get
    Protected Set(value As EntityCollection)
      Me._components = value
    End Set
  End Property

  Public Overridable ReadOnly Property Process As EntityProcess
    Get
      ' This is the first assigned process, or Nothing when the list is empty. GetIcon gives its
      ' key's icon precedence.
      Return Me.Processes.FirstOrDefault()
    End Get
  End Property

  Private _acl As EntityACL = New EntityACL(Me)
  Public Overridable ReadOnly Property ACL As EntityACL
    Get
      ' The ACL is also built lazily here, so ACL never returns Nothing, even if the field was
      ' cleared.
      If Me._acl Is Nothing Then
        Me._acl = New EntityACL(Me)
      End If
      Return Me._acl
    End Get
  End Property

  <Auditable("aclID")>
  Public Overridable Property InternalACL As ACL
  <Auditable()>
  Protected Overridable Property ParentID As Integer?

  ''' <summary>
  ''' The collection is bound to this entity as parent, so an entity added here gets its ParentID
  ''' set to this entity's Id.
  ''' </summary>
  Private _components As EntityCollection = New EntityCollection(Me)
  Private _processes As IList(Of EntityProcess) = New List(Of EntityProcess)

  Protected Friend Overridable Property Processes As IList(Of EntityProcess)
    Get
      Return Me._processes
    End Get
    Set(value As IList(Of EntityProcess))
      Me._processes = value
    End Set
  End Property

  Protected Sub New()
    Me.Status = EntityStatus.Active
  End Sub

  Protected Sub New(type As EntityType, name As String)

    Me.Status = EntityStatus.Active

    If type Is Nothing Then
      Throw New ArgumentNullException("type")
    End If

    Me.Type = type
    Me.Name = name

    If Log.IsDebugEnabled Then
      If String.IsNullOrWhiteSpace(name) Then
        Log.DebugFormat("Constructed {0}", type.Name)
      Else
        Log.DebugFormat("Constructed {0} '{1}'", type.Name, Me.Name)
      End If
    End If

  End Sub

  Public Delegate Sub PreDeleteEventHandler(ent As EntityBase)
  ''' <summary>
  ''' The event is Shared, so one handler list serves all entities. It is raised with the entity
  ''' about to be deleted, before that entity is detached from its parent and before the base Delete
  ''' runs.
  ''' </summary>
  Public Shared Event PreDelete As PreDeleteEventHandler
  Protected Overridable Sub OnDelete()

    RaiseEvent PreDelete(Me)

    ' Removing through the parent's Components also clears this entity's ParentID. The parent
    ' itself is loaded by ID.
    If Me.HasParent() Then
      Me.GetParent().Components.Remove(Me)
    End If

  End Sub

  Public Overridable Sub AssignProcess(stage As ProcessStage, status As ProcessStatus)

    EntityProcess.AssignProcess(Me, stage, status)

    If Log.IsDebugEnabled Then
      Log.DebugFormat("Entity '{0}' assigned to Process Stage '{1}'", Me.Name, stage.Name)
    End If

  End Sub

  Public Overrides Sub Delete()
    ' An Id of 0 skips everything: no event is raised and nothing is deleted.
    If Me.Id = 0 Then Exit Sub
    Me.OnDelete()
    MyBase.Delete()
    If Log.IsDebugEnabled Then
      Log.DebugFormat("Deleted '{0}'", Me.Name)
    End If
  End Sub

  Public Overridable Function GetChildCount() As Integer
    Return GetQuery("EntityBase.GetChildCount").SetInt32("pid", Me.Id).Result(Of Integer)()
  End Function

  Public Overridable Function GetDescendantIDs() As IList(Of Integer)
    Return GetQuery("EntityBase.GetDescendantIDs").SetInt32("id", Me.Id).List(Of Integer)()
  End Function

  Public Overridable Function GetFileCount() As Integer
    Return GetQuery("EntityBase.GetFileCount").SetInt32("pid", Me.Id).Result(Of Integer)()
  End Function

  Public Overridable Function GetIcon() As String
    ' Icon precedence is the current process's key icon, then this entity's own icon, then its
    ' type's icon. An entity with no process and no icon shows its type icon.
    If Me.Process IsNot Nothing Then
      Return Me.Process.Key.Icon
    End If
    If String.IsNullOrWhiteSpace(Me.Icon) Then
      Return Me.Type.Icon
    End If
    Return Me.Icon
  End Function

  Public Overridable Function GetParent() As EntityBase
    If Not Me.ParentID.HasValue Then Return Nothing
    ' The parent is loaded again on every call. Code that walks ancestors repeatedly can use
    ' EntityCache to reuse entities it has already loaded.
    Return Load(Me.ParentID.Value)
  End Function

  Public Overridable Function GetParentID() As Integer?
    Return Me.ParentID
  End Function

  Public Overridable Function HasParent() As Boolean
    Return Me.ParentID.HasValue
  End Function

  ''' <summary>
  ''' Only the ID is stored here, and the parent's Components is not updated. EntityCollection.Add
  ''' and Remove are the paths that keep both sides in step.
  ''' </summary>
  Public Overridable Sub SetParent(parent As EntityBase)
    If parent Is Nothing Then
      Me.ParentID = Nothing
    Else
      Me.ParentID = parent.Id
    End If
  End Sub

  Public Shared Function Exists(id As Int32) As Boolean
    Return GetQuery("EntityBase.Exists").SetInt32("id", id).Exists()
  End Function

  Public Shared Function Find(type As String, name As String) As IList(Of Integer)
    Return GetQuery("EntityBase.Find").SetString("type", type).SetString("name", name).List(Of Integer)()
  End Function

  Public Shared Function GetRecycleBinIDs() As IList(Of Integer)
    Return GetQuery("EntityBase.GetEntityIDs").SetInt32("status", 4).List(Of Integer)()
  End Function

  Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of EntityBase)()

End Class
