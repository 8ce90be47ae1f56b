' Defines a kind of entity together with what belongs to it: an access list, create and properties
' canvases, an explorer root folder, a management view and links to allowed child types. Create
' builds and persists that whole set, and Delete tears it down in order after raising the shared
' PreDelete event. Name and icon changes are mirrored onto the root folder. Permissions are
' bitmasks built from CreatorAllowed and CreatorDenied, and IsValidRelationship decides whether
' one type may be linked as a child of another.
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports Sydatra.Services

Imports NHibernate.Linq

Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Events
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Files
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Services.Canvas

<Auditable()>
Public Class EntityType
  Inherits ElementWithCustomId(Of EntityType, Int32)

  Protected Sub New()
  End Sub

  Private Sub New(name As String, desc As String)
    MyBase.New(name, desc)
  End Sub

  Public Delegate Sub PreDeleteEventHandler(entType As EntityType)
  Public Shared Event PreDelete As PreDeleteEventHandler

  <Auditable()>
  Public Overrides Property Name As String
    Get
      Return MyBase.Name
    End Get
    Set(value As String)
      MyBase.Name = value
      ' The root folder shows the type's name, so once the folder exists it is renamed along with
      ' the type.
      If Me.RootFolder IsNot Nothing Then
        Me.RootFolder.Name = value
      End If
    End Set
  End Property

  Private _icon As String

  <Auditable()>
  Public Overridable Property Icon As String
    Get
      If String.IsNullOrWhiteSpace(Me._icon) Then Return Nothing
      Return Me._icon
    End Get
    Set(value As String)
      ' A blank icon is rejected with an exception. EntityBase.Icon instead accepts a blank value
      ' and stores it as Nothing.
      If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentNullException("Icon")
      Me._icon = value
      If Me.RootFolder IsNot Nothing Then
        Me.RootFolder.Icon = value
      End If
    End Set
  End Property

  Private _acl As ACL

  <Auditable("aclID")>
  Public Overridable Property ACL As ACL
    Get
      Return Me._acl
    End Get
    Protected Set(value As ACL)
      Me._acl = value
    End Set
  End Property

  <Auditable("docTypeID")>
  Public Overridable Property DefaultDocType As DocumentType

  <Auditable("CreateCanvasID")>
  Public Overridable Property CreateCanvas As CanvasDocument

  <Auditable("PropertiesCanvasID")>
  Public Overridable Property PropertiesCanvas As CanvasDocument

  Public Overridable Function CreateEntity(name As String) As EntityBase

    Dim ent As GenericEntity = New GenericEntity(Me, name)
    ' The entity is persisted before the event is raised, and the event receives its Id along with
    ' the type's name.
    ent.Persist()

    Call EntityEvent.CreateEntity(ent.Id, Me.Name)
    Return ent

  End Function

  Public Overrides Sub Delete()

    ' This check comes before the Id test, so even an unsaved built-in type throws.
    If Me.IsBuiltIn Then
      Throw New InvalidOperationException("Built-in Entity Types cannot be deleted!")
    End If

    If Me.Id = 0 Then
      Exit Sub
    End If

    ' Order matters here. Handlers see the type intact; then its canvas documents are destroyed
    ' and it is unlinked from each parent type, and only then does the base Delete run.
    RaiseEvent PreDelete(Me)
    Me.DestroyDocuments()

    For Each parentType In Me.GetParentTypes()
      parentType.Links.Remove(Me)
    Next

    MyBase.Delete()

  End Sub

  Public Overridable Function GetEntityCount() As Int64
    Return GetQuery("EntityType.GetEntityCount").SetInt32("type", Me.Id).Count()
  End Function

  Public Overridable Function GetParentTypes() As IList(Of EntityType)
    Return GetQuery("EntityType.GetParentTypes").SetInt32("id", Me.Id).List(Of EntityType)()
  End Function

  Public Overridable Function GetPermissions() As Integer
    ' Denied bits override allowed ones. With Allowed 7 and Denied 2, the result is 7 And Not 2 =
    ' 5.
    Return Me.CreatorAllowed And Not Me.CreatorDenied
  End Function

  Public Overridable Function HasParentTypes() As Boolean
    Return GetQuery("EntityType.HasParentTypes").SetInt32("id", Me.Id).Exists()
  End Function

  Public Overridable Function HasPermissions(perms As Integer) As Boolean
    ' This is true only when every requested bit is granted. With permissions 5, asking for 5
    ' passes, but asking for 6 fails because 5 And 6 = 4. Asking for 0 always passes.
    Return (Me.GetPermissions() And perms) = perms
  End Function

  Protected Overridable Sub DestroyDocuments()
    ' Each Guid from the query is loaded and destroyed if it still loads. The two canvases held
    ' directly are then destroyed and their references cleared.
    For Each docID In GetQuery("EntityType.DestroyDocuments").SetInt32("id", Me.Id).List(Of Guid)()
      Dim doc = CanvasDocument.Load(docID)
      If doc IsNot Nothing Then
        doc.Destroy()
      End If
    Next
    If Me.CreateCanvas IsNot Nothing Then
      Me.CreateCanvas.Destroy()
      Me.CreateCanvas = Nothing
    End If
    If Me.PropertiesCanvas IsNot Nothing Then
      Me.PropertiesCanvas.Destroy()
      Me.PropertiesCanvas = Nothing
    End If
  End Sub

  Public Shared Function Create(customID As String, icon As String, name As String, Optional desc As String = Nothing) As EntityType
    ' The icon setter runs here while RootFolder is still Nothing, so the folder is given the name
    ' and icon explicitly. A blank icon throws at this point.
    Dim entType As New EntityType(name, desc) With {
      .Icon = icon,
      .IsExplorable = True
    }
    entType.SetCustomId(customID, False)
    entType.ACL = New ACL(ACLType.EntityType)
    entType.CreateCanvas = New CanvasDocument(CanvasType.Create, True)
    entType.PropertiesCanvas = New CanvasDocument(CanvasType.Properties, True)
    entType.RootFolder = New ExplorerFolder(name, Nothing) With {
      .Icon = icon
    }
    entType.RootFolder.Form = TabbedForm.Create()
    entType.RootFolder.SetEntityType(entType)
    entType.View = Queries.View.CreateManagementView()
    entType.Persist()
    ' These two steps use entType.Id, so they come after Persist. For Id 12, the view name becomes
    ' "entity.type:12".
    entType.View.Bounds.Anchor.Add(New QueryAnchor.Node({entType.Id}))
    entType.View.Name = String.Format("entity.type:{0}", entType.Id)
    Return entType
  End Function

  Public Shared Function IsValidRelationship(pt As EntityType, ct As EntityType) As Boolean

    If pt.Id = ct.Id Then
      Return False
    End If

    ' A link that already exists is refused, so it is not added twice.
    If pt.Links.Contains(ct) Then
      Return False
    End If

    ' Nor may ct stand above pt: the link would close a cycle of types.
    If IsAncestor(ct, pt) Then
      Return False
    End If

    Return GetQuery("EntityType.IsValidRelationship").SetInt32("pt", pt.Id).SetInt32("ct", ct.Id).Result(Of Boolean)()

  End Function

  Private Shared Function IsAncestor(ancestor As EntityType, type As EntityType) As Boolean
    ' Recursive walk up the parent types, with one query per type visited. With A parent of B and
    ' B parent of C, IsAncestor(A, C) finds B among C's parents, then finds A among B's parents
    ' and returns True.
    Return type.GetParentTypes().Any(Function(p) p.Id = ancestor.Id OrElse IsAncestor(ancestor, p))
  End Function

  Public Shared Function ListExplorable() As IEnumerable(Of EntityType)
    Return GetQuery("EntityType.ListExplorable").List(Of EntityType)()
  End Function

  Public Shared Function ListRoot() As IEnumerable(Of EntityType)
    Return GetQuery("EntityType.ListRoot").List(Of EntityType)()
  End Function

  Public Shared Function ListShortcuts() As IEnumerable(Of EntityType)
    Return GetQuery("EntityType.ListShortcuts").List(Of EntityType)()
  End Function

  <Auditable()>
  Public Overridable Property IsBuiltIn As Boolean
    Protected Set(value As Boolean)
      Me._isBuiltIn = value
    End Set
    Get
      Return Me._isBuiltIn
    End Get
  End Property
  Private _isBuiltIn As Boolean

  Public Overrides ReadOnly Property IsCustomIdRequired As Boolean
    Get
      ' Every entity type must carry a custom ID, and Create sets it before persisting.
      Return True
    End Get
  End Property

  <Auditable()>
  Public Overridable Property IsExplorable As Boolean

  <Auditable()>
  Public Overridable Property IsRoot As Boolean

  <Auditable()>
  Public Overridable Property IsShortcut As Boolean

  <Auditable()>
  Public Overridable Property IsSecurable As Boolean

  <Auditable()>
  Public Overridable Property IsParentSecurityCopied As Boolean

  Public Overridable ReadOnly Property IsCreatorAdded As Boolean
    Get
      ' True as soon as either mask has any bit set.
      Return Me.CreatorAllowed <> 0 OrElse Me.CreatorDenied <> 0
    End Get
  End Property

  <Auditable()>
  Public Overridable Property CreatorAllowed As Int32
  <Auditable()>
  Public Overridable Property CreatorDenied As Int32

  Private _links As EntityTypeLinkCollection = New EntityTypeLinkCollection(Me)

  Public Overridable Property Links As EntityTypeLinkCollection
    Get
      Return Me._links
    End Get
    Protected Set(value As EntityTypeLinkCollection)
      Me._links = value
    End Set
  End Property

  Private _rootFolder As ExplorerFolder

  <Auditable("rootFolderID")>
  Public Overridable Property RootFolder As ExplorerFolder
    Get
      Return Me._rootFolder
    End Get
    Protected Set(value As ExplorerFolder)
      Me._rootFolder = value
    End Set
  End Property

  Private _view As View

  <Auditable("viewID")>
  Public Overridable Property View As View
    Get
      Return Me._view
    End Get
    Protected Set(value As View)
      Me._view = value
    End Set
  End Property

End Class
