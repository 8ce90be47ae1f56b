' Links document types to the entity types they apply to, and persists those links through the
' current NHibernate session. DocTypeEntityType is one link whose parent is a DocumentType and
' whose child is an EntityType. DocTypeEntityTypeCollection holds the links of a single document
' type, keyed by entity type id. Update makes that set match a given list, deleting stale links
' and flushing the session. DocumentType.Delete clears rows that depend on the type with named
' queries, destroys its canvas, and only then runs its own base deletion.
Imports System.Collections.Generic
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Collections
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Entities

Public Class DocTypeEntityType
  Inherits MapCollectionItem(Of DocTypeEntityType, DocumentType, EntityType)

  ''' <summary>
  ''' DocType and EntityType are typed views over the base Parent and Child, so the mapping base
  ''' class and this class always refer to the same pair.
  ''' </summary>
  Public Overridable Property DocType() As DocumentType
    Get
      Return Me.Parent
    End Get
    Protected Set(ByVal value As DocumentType)
      Me.Parent = value
    End Set
  End Property

  Public Overridable Property EntityType() As EntityType
    Get
      Return Me.Child
    End Get
    Protected Set(ByVal value As EntityType)
      Me.Child = value
    End Set
  End Property

#Region " Constructors "

  Protected Sub New()
    ' Required by NHibernate
  End Sub

  Friend Sub New(ByVal doctype As DocumentType, ByVal entType As EntityType)
    MyBase.New(doctype, entType)
  End Sub

#End Region

  ''' <summary>
  ''' Removes the link from its document type's collection first, and runs the base deletion only
  ''' when that removal reports success, so a link the collection does not hold is left alone.
  ''' </summary>
  Public Overrides Sub Delete()
    If Me.DocType.EntityTypes.Remove(Me.EntityType) Then
      MyBase.Delete()
    End If
  End Sub

#Region " Static Members "

  ''' <summary>
  ''' Bulk-deletes the links of the given entity type with a named query bound to its id, without
  ''' loading or changing any in-memory collection.
  ''' </summary>
  Public Shared Sub DeleteByEntityType(ByVal entType As EntityType)
    Dim sql As NHibernate.IQuery = CurrentSession.GetQuery("DocTypeEntityType.DeleteByEntityType")
    sql.SetInt32("etid", entType.Id)
    sql.ExecuteUpdate()
  End Sub

#End Region

End Class

Public Class DocTypeEntityTypeCollection
  Inherits MapCollection(Of DocTypeEntityType, DocumentType, EntityType)

#Region " Constructors "

  Protected Sub New()
    'Required by NHibernate
  End Sub

  Friend Sub New(ByVal docType As DocumentType)
    MyBase.New(docType)
  End Sub

#End Region

  ''' <summary>
  ''' Links are keyed by entity type id, so adding a type that is already present keeps the existing
  ''' link and creates no duplicate.
  ''' </summary>
  Public Overloads Sub Add(ByVal type As EntityType)
    Dim item As DocTypeEntityType = Nothing
    If Not Items.TryGetValue(type.Id, item) Then

      ' The item does not exist, so add it
      item = New DocTypeEntityType(Me.Parent, type)
      Items(type.Id) = item
    End If

  End Sub

  ''' <summary>
  ''' Iterates a copy of the values because Remove changes Items, and changing the live dictionary
  ''' would break the enumeration; Items.Clear then empties whatever remains.
  ''' </summary>
  Public Overloads Sub Clear()

    ' Remove the Sets from the DB
    For Each item As DocTypeEntityType In New List(Of DocTypeEntityType)(Items.Values)
      Remove(item.EntityType)
    Next

    ' Clear the collection of Entities
    Items.Clear()

  End Sub

  ''' <summary>
  ''' Ids for which EntityType.Load returns Nothing are skipped, so unknown ids neither add links
  ''' nor stop the update.
  ''' </summary>
  Public Overloads Sub Update(ByVal entTypeIds As IEnumerable(Of Integer))
    Dim types As List(Of EntityType) = New List(Of EntityType)()
    For Each id As Integer In entTypeIds
      Dim ent As EntityType = EntityType.Load(id)
      If ent IsNot Nothing Then types.Add(ent)
    Next
    Update(types)
  End Sub

  ''' <summary>
  ''' Makes the collection match entTypes exactly: with links {1,2,3} and input {2,4}, 4 is added, 2
  ''' is kept, and 1 and 3 are deleted, giving {2,4}.
  ''' </summary>
  Public Overloads Sub Update(ByVal entTypes As IEnumerable(Of EntityType))
    Dim hash As Dictionary(Of Integer, EntityType) = New Dictionary(Of Integer, EntityType)()

    ' Update the collection
    For Each ent As EntityType In entTypes
      Add(ent)
      hash(ent.Id) = ent

    Next

    ' Delete items not in the updated collection
    For Each item As DocTypeEntityType In New List(Of DocTypeEntityType)(Items.Values)

      ' The loop walks a copy because item.Delete removes the entry from this collection's Items
      ' while iterating.
      If Not hash.ContainsKey(item.EntityType.Id) Then

        ' Item not found, so Delete it
        item.Delete()
      End If

    Next

    CurrentSession.Flush()

  End Sub

End Class


<Auditable()> _
Public Class DocumentType
   Inherits ElementWithCustomId(Of DocumentType, Integer)

  Private _category As String

  Private _entTypes As DocTypeEntityTypeCollection

  Public Shared Event PreDelete(ByVal docType As DocumentType)

  Private Shared ReadOnly Lock As New Object()

#Region " Constructors "

  Protected Sub New()
    Me._entTypes = New DocTypeEntityTypeCollection(Me)
  End Sub

  Public Sub New(ByVal name As String, Optional ByVal desc As String = Nothing)
    MyBase.New(name, desc)
    Me._entTypes = New DocTypeEntityTypeCollection(Me)
    ' Only the public constructor creates a canvas; the protected one leaves Canvas unset for
    ' NHibernate to fill.
    Me.Canvas = New Canvas.CanvasDocument(Services.Canvas.CanvasType.Documents, True)
  End Sub

#End Region

#Region " Standard Properties "

  <Auditable("CanvasID")>
  Public Overridable Property Canvas As Canvas.CanvasDocument

  <Auditable()>
  Public Overridable Property Category As String
     Get
        ' A blank or whitespace category is stored and returned as Nothing, so callers see a
        ' single value meaning "no category".
        If String.IsNullOrWhiteSpace(Me._category) Then Return Nothing
        Return Me._category
     End Get
     Set(ByVal value As String)
        If String.IsNullOrWhiteSpace(value) Then
           Me._category = Nothing
        Else
           Me._category = value
        End If
     End Set
  End Property

  <Auditable("name")> _
  Public Overrides Property Name() As String
    Get
      Return MyBase.Name
    End Get
    Set(ByVal value As String)
      If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentNullException("Name")
      MyBase.Name = value
    End Set
  End Property

  Public Overridable Property EntityTypes() As DocTypeEntityTypeCollection
    Get
      Return Me._entTypes
    End Get
    Protected Set(ByVal value As DocTypeEntityTypeCollection)
      Me._entTypes = value
    End Set
  End Property

  <Auditable()> _
  Public Overridable Property IsAssignable() As Boolean

  <Auditable()> _
  Public Overridable Property IsDefault() As Boolean

#End Region


#Region " Standard Methods "

  ' Delete
  Public Overrides Sub Delete()
    ' Unsaved types (Id 0) and the default type are never deleted; the call simply returns.
    If Me.Id = 0 OrElse Me.IsDefault Then Return ' Don't delete Default
    ' PreDelete handlers run before any data changes, and the two named queries release rows that
    ' refer to this id before the base deletion removes the type itself.
    RaiseEvent PreDelete(Me)
    Me.UpdateEntityTypes()
    Me.UpdateFileFolders()
    Me.Canvas.Destroy()
    MyBase.Delete()
  End Sub

  ' Count of Files using this Document Type
  Public Overridable Function FileCount() As Long
    Dim sql As NHibernate.IQuery = CurrentSession.GetQuery("DocumentType.FileCount")
    sql.SetInt32("id", Me.Id)
    Return sql.UniqueResult(Of Long)()
  End Function

#End Region

#Region " Static Methods "

  ' Ensure that a Default Doc Type exists; if not, create one
  Public Shared Function InitDefault() As DocumentType
    ' The shared lock makes load-then-create atomic within this process, so concurrent callers do
    ' not each persist a separate default.
    SyncLock Lock
      Dim dtype As DocumentType = LoadDefault()
      If dtype Is Nothing Then
        dtype = New DocumentType("Default", "Default Document Type")
        dtype.IsDefault = True
        dtype.IsAssignable = True
        dtype.Persist()
      End If
      Return dtype
    End SyncLock
  End Function

  ' Find the default Doc Type
  Public Shared Function LoadDefault() As DocumentType
    Dim sql As NHibernate.IQuery = CurrentSession.GetQuery("DocumentType.LoadDefault")
    ' UniqueResult yields Nothing when no default row exists, and InitDefault relies on that to
    ' decide whether to create one.
    Return sql.UniqueResult(Of DocumentType)()
  End Function

#End Region

  ' Used before Delete is executed
  Private Sub UpdateEntityTypes()
    Dim sql As NHibernate.IQuery = CurrentSession.GetQuery("DocumentType.UpdateEntityTypes")
    sql.SetInt32("id", Me.Id)
    sql.ExecuteUpdate()
  End Sub

  ' Used before Delete is executed
  Private Sub UpdateFileFolders()
    Dim sql As NHibernate.IQuery = CurrentSession.GetQuery("DocumentType.UpdateFileFolders")
    sql.SetInt32("id", Me.Id)
    sql.ExecuteUpdate()
  End Sub

End Class
