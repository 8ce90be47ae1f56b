' Models a parent-to-child relationship between two entity types as a link, plus the per-parent
' collection that holds those links keyed by child ID. New links come only from the collection's
' Add, which checks the pairing first. Deletion goes back through the parent's Links collection.
' Counts and lookups run named queries on the parent and child IDs.
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Collections
Imports Sydatra.Data.Entities

<Auditable()> Public Class EntityTypeLink
   Inherits MapCollectionItem(Of EntityTypeLink, EntityType, EntityType)

   <Auditable("ParentTypeId")> _
   Public Overridable Property ParentType As EntityType
      Get
         Return Me.Parent
      End Get
      Protected Set(value As EntityType)
         Me.Parent = value
      End Set
   End Property
   <Auditable("ChildTypeId")> _
   Public Overridable Property ChildType As EntityType
      Get
         Return Me.Child
      End Get
      Protected Set(value As EntityType)
         Me.Child = value
      End Set
   End Property

#Region " Constructors "

   Protected Sub New()
      MyBase.New()
   End Sub

   Friend Sub New(parent As EntityType, child As EntityType)
      MyBase.New(parent, child)
   End Sub

   Public Overrides Sub Delete()
      ' When the parent's collection reports that the removal succeeded, the method returns
      ' without calling the base delete; only a False result reaches the base delete and the
      ' immediate flush.
      If Me.ParentType.Links.Remove(Me.ChildType) Then
         Return
      End If

      MyBase.Delete()
      CurrentSession.Flush()
   End Sub

#End Region

   ''' <summary>
   ''' Counts through the named query, filtered by both the parent and the child type IDs.
   ''' </summary>
   Public Overridable Function EntityCount() As Long
      Return PersistableBase(Of EntityTypeLink, Integer).GetQuery("EntityTypeLink.EntityCount").
                  SetInt32("ptid", Me.ParentType.Id).
                  SetInt32("ctid", Me.ChildType.Id).
                  Count()
   End Function

   Public Shared Function Load(ptid As Integer, ctid As Integer) As EntityTypeLink
      Return PersistableBase(Of EntityTypeLink, Integer).
               GetQuery("EntityTypeLink.Load").
               SetInt32("ptid", ptid).
               SetInt32("ctid", ctid).
               [Result](Of EntityTypeLink)()
   End Function

End Class

Public Class EntityTypeLinkCollection
   Inherits MapCollection(Of EntityTypeLink, EntityType, EntityType)

   Protected Sub New()
      MyBase.New()
   End Sub

   Friend Sub New(parent As EntityType)
      MyBase.New(parent)
   End Sub

   Public Overloads Function Add(child As EntityType) As EntityTypeLink
      ' An existing link for this child is returned as is, without checking the relationship
      ' again, so adding the same child twice gives back the same object.
      Dim lnk As EntityTypeLink = Me(child)
      If lnk Is Nothing Then
         If Not EntityType.IsValidRelationship(Me.Parent, child) Then
            Throw New InvalidOperationException(String.Format("'{0}' cannot be added to '{1}'!", child.Name, Me.Parent.Name))
         End If

         lnk = New EntityTypeLink(Me.Parent, child)
         Me.Items(child.Id) = lnk
      End If
      Return lnk
   End Function

   Public Overrides Function GetEnumerator() As IEnumerator(Of EntityTypeLink)
      ' Enumeration is sorted by child type name, not by the ID keys of the map.
      Return Me.Items.Values.OrderBy(Function(item) item.ChildType.Name).GetEnumerator()
   End Function

End Class
